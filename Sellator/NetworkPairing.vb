Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

<CLSCompliant(False)>
Public Class NetworkPairing
    ''' <summary>
    ''' TCP port shared by the slave's listener and the master's client, so both sides must use the
    ''' same value.
    ''' </summary>
    Const Port As Integer = 2601
    ''' <summary>
    ''' Total zone count given to the constructor and sent as a single byte in the handshake, so
    ''' values above 255 cannot be sent.
    ''' </summary>
    Dim m_ZoneCount As Integer = 0
    ''' <summary>
    ''' Set from the peer's handshake byte; LocalZoneCount subtracts it from m_ZoneCount.
    ''' </summary>
    Dim m_RemoteZoneCount As Integer = 0
    Dim m_IsMaster As Boolean = True
    Dim m_WorkerThread As Thread
    Dim m_Running As Boolean = True
    Dim m_Listener As TcpListener
    Dim m_Connected As Boolean = False
    Dim m_Client As TcpClient
    Dim m_LastDIState(4) As Boolean
    Dim m_RemoteIP As String = ""
    ''' <summary>
    ''' Refreshed at handshake and at the start of every EvalMessage; the ping timer treats a gap of
    ''' more than 10 seconds as a lost link.
    ''' </summary>
    Dim m_LastCommunication As Date = Date.Now
    Dim WithEvents m_PingTimer As New Timers.Timer
    ''' <summary>
    ''' Filled by the worker thread in EvalMessage and drained by ReadEventData on the caller's
    ''' thread, which is why both sides lock it.
    ''' </summary>
    Dim m_EventQueue As New Generic.Queue(Of CanEvent)
    ReadOnly m_LinuxCanDriver As LinuxCanDriver = New LinuxCanDriver("can0", "1000000")
    ReadOnly m_LinuxIO As New LinuxIOWrapper
    Dim m_ConnectionTime As DateTime
    ''' <summary>
    ''' Number of times the slave still sends its pair of CAN frames, one pair every 10 seconds
    ''' after connecting.
    ''' </summary>
    Dim m_SendNormalModeCounter As Integer = 3


    Public Event NewDataIn(i As Integer)
    Public Event NewDataOut(i As Integer)
    Public Event StatusChange(status As NetworkPairingStatus, RemoteZoneCount As Integer)
    Public Enum NetworkPairingStatus
        NotSet
        Disconnected
        Connected
        SoloMode
    End Enum

    Public Enum FunctionType As Byte
        WriteTransmitData
        ReadEventData
        SendDO
        Phases
    End Enum
    ''' <summary>
    ''' One framed message: byte 0 is the FunctionType, then the body. Event types carry a 4-byte id
    ''' and the CAN data bytes, SendDO carries Chip, Offset and State, and Phases carries raw bytes.
    ''' </summary>
    Private Class NetworkData
        Public ev As CanEvent = Nothing
        Public func As FunctionType
        Public doData As DOData = Nothing
        Public Phases() As Byte = Nothing

        Overrides Function ToString() As String
            Return $"{NameOf(ev)}: {ev}, {NameOf(func)}: {func}, {NameOf(doData)}: {doData}, {NameOf(Phases)}: {If(Phases Is Nothing, String.Empty, BitConverter.ToString(Phases))}"
        End Function

        Public Sub New()

        End Sub
        ''' <summary>
        ''' data(0) is read before the Try, so the array needs at least one byte. Errors while
        ''' parsing the body are only printed, which leaves ev, doData or Phases as Nothing.
        ''' </summary>
        Public Sub New(ByRef data() As Byte)
            func = data(0)
            Try
                Select Case func
                    Case FunctionType.ReadEventData
                        ev = New CanEvent
                        ev.id = BitConverter.ToUInt32(data, 1)
                        ev.data = data.Skip(5).Take(8).ToArray
                    Case FunctionType.WriteTransmitData
                        ev = New CanEvent
                        ev.id = BitConverter.ToUInt32(data, 1)
                        ev.data = data.Skip(5).Take(8).ToArray
                    Case FunctionType.SendDO
                        doData = New DOData
                        doData.Chip = BitConverter.ToInt32(data, 1)
                        doData.Offset = BitConverter.ToInt32(data, 5)
                        ' Only byte 9 is read, the first of the four bytes GetBytes writes for the
                        ' Integer State; any nonzero byte gives True.
                        doData.State = BitConverter.ToBoolean(data, 9)
                    Case FunctionType.Phases
                        Phases = data.Skip(1).Take(data.Length - 1).ToArray
                End Select
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Builds the body without its length prefix, which SendData adds. The layout must match
        ''' the parsing constructor field for field.
        ''' </summary>
        Public Function GetBytes() As Byte()
            Dim list As New Generic.List(Of Byte)
            With list
                .Add(func)

                Select Case func
                    Case FunctionType.WriteTransmitData
                        .AddRange(BitConverter.GetBytes(ev.id))
                        .AddRange(ev.data)
                    Case FunctionType.ReadEventData
                        .AddRange(BitConverter.GetBytes(ev.id))
                        .AddRange(ev.data)
                    Case FunctionType.SendDO
                        .AddRange(BitConverter.GetBytes(doData.Chip))
                        .AddRange(BitConverter.GetBytes(doData.Offset))
                        .AddRange(BitConverter.GetBytes(doData.State))
                    Case FunctionType.Phases
                        .AddRange(Phases)
                End Select
            End With
            Return list.ToArray
        End Function
    End Class
    ''' <summary>
    ''' Payload of a SendDO message. State is an Integer, so a Boolean passed in becomes 0 or -1.
    ''' </summary>
    Class DOData
        Public Chip As Integer
        Public Offset As Integer
        Public State As Integer

        Public Sub New(chip As Integer, offset As Integer, state As Integer)
            Me.Chip = chip
            Me.Offset = offset
            Me.State = state
        End Sub

        Public Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Reads and writes clsMain.SlavePhases directly. That is the same storage EvalMessage
    ''' overwrites when a Phases message arrives.
    ''' </summary>
    Public Property Phases() As Byte()
        Get
            Return clsMain.SlavePhases
        End Get
        Set(ByVal value As Byte())
            clsMain.SlavePhases = value
        End Set
    End Property

    Friend ReadOnly Property LinuxIOs As LinuxIOWrapper
        Get
            Return m_LinuxIO
        End Get
    End Property

    ReadOnly Property isConnected As Boolean
        Get
            Return m_Connected
        End Get
    End Property

    ReadOnly Property RemoteZoneCount As Integer
        Get
            Return m_RemoteZoneCount
        End Get
    End Property

    ReadOnly Property RemoteIp As String
        Get
            Return m_RemoteIP
        End Get
    End Property

    ''' <summary>
    ''' Zones handled on this unit; for example, a total of 12 with 4 remote leaves 8 local.
    ''' </summary>
    ReadOnly Property LocalZoneCount As Integer
        Get
            Return m_ZoneCount - m_RemoteZoneCount
        End Get
    End Property

    ''' <summary>
    ''' The ping timer starts here, before any connection exists. It does nothing until m_Connected
    ''' is set.
    ''' </summary>
    Public Sub New(ZoneCount As Integer)
        m_ZoneCount = ZoneCount

        m_PingTimer.Interval = 1000
        m_PingTimer.Enabled = True
    End Sub

    Public Sub StartMaster()
        m_WorkerThread = New Thread(AddressOf Me.MasterWorker)
        m_IsMaster = True
        m_WorkerThread.Start()
    End Sub

    ''' <summary>
    ''' The CAN driver is initialised before the thread starts, because SlaveWorker polls it as soon
    ''' as it is connected.
    ''' </summary>
    Public Sub StartSlave()
        RaiseEvent StatusChange(NetworkPairingStatus.NotSet, 0)
        m_WorkerThread = New Thread(AddressOf Me.SlaveWorker)
        m_LinuxCanDriver.Init()
        m_IsMaster = False
        m_WorkerThread.Start()
    End Sub

    ''' <summary>
    ''' Accepts a single master and then loops until StopAll or an exception. Any error ends the
    ''' worker, and no new connection is accepted afterwards.
    ''' </summary>
    Public Sub SlaveWorker()
        Console.WriteLine("Start Slave")
        m_Listener = New TcpListener(IPAddress.Any, Port)
        Dim localEvent As New CanEvent

        Try
            m_Listener.Start()
            m_Client = m_Listener.AcceptTcpClient
            m_Client.ReceiveTimeout = 5000
            m_Client.SendTimeout = 5000
            Console.WriteLine("Slave Connected to Master")
            ' The slave reads the master's zone count before writing its own. The master does the
            ' reverse, and swapping either order would leave both sides blocked.
            m_RemoteZoneCount = m_Client.GetStream.ReadByte
            m_Client.GetStream.WriteByte(CByte(m_ZoneCount))
            Dim phasesData As New NetworkData
            phasesData.func = FunctionType.Phases

            phasesData.Phases = clsMain.SlavePhases
            Console.WriteLine("Sending Phases: " & phasesData.ToString)

            SendData(phasesData)
            m_LastCommunication = Date.Now
            m_Connected = True
            m_RemoteIP = CType(m_Client.Client.RemoteEndPoint, System.Net.IPEndPoint).Address.ToString
            Console.WriteLine("Connection from: " & m_RemoteIP)
            m_ConnectionTime = DateTime.Now
            While m_Running
                ' Up to three times, each 10 seconds after the previous send or the connection,
                ' the same 8-byte payload is written to two fixed CAN ids.
                If m_SendNormalModeCounter > 0 AndAlso m_ConnectionTime.AddSeconds(10) < DateTime.Now Then
                    m_ConnectionTime = DateTime.Now
                    m_SendNormalModeCounter -= 1
                    m_LinuxCanDriver.WriteTransmitData(1543, {&H2B, &H8, &H15, &H0, &H2, 0, &H0, &H0})
                    m_LinuxCanDriver.WriteTransmitData(1549, {&H2B, &H8, &H15, &H0, &H2, 0, &H0, &H0})
                End If
                If m_LinuxCanDriver.ReadEventData(localEvent) Then
                    ' The low 7 bits pick the node. For example, 0x18A gives 10 and is forwarded,
                    ' while 0x18B gives 11 and is dropped, as are results below 7 and results of
                    ' 12, 17 or 18.
                    Dim local_id As Short = localEvent.id And &H7F
                    If local_id < 7 Or local_id = 11 Or local_id = 12 Or local_id = 17 Or local_id = 18 Then Continue While
                    Dim eventData As New NetworkData
                    eventData.func = FunctionType.ReadEventData
                    eventData.ev = localEvent
                    SendData(eventData)
                    ' Skipping the socket check and the sleep lets a backlog of local CAN events
                    ' drain before the next network read.
                    Continue While
                End If
                If m_Client.Client.Available > 0 Then

                    EvalMessage(m_Client.GetStream)
                    ' Connected is raised after every received message, so listeners see it
                    ' repeatedly.
                    RaiseEvent StatusChange(NetworkPairingStatus.Connected, m_RemoteZoneCount)
                End If
                Thread.Sleep(1)
            End While
            Thread.Sleep(1)
        Catch ex As Exception
            Console.WriteLine("Slave DC")
            Console.WriteLine(ex.Message)
            Console.WriteLine(ex.StackTrace)
            ' Disconnected is suppressed when StopAll cleared m_Running, because the exception
            ' then comes from stopping the listener.
            If m_Running Then
                RaiseEvent StatusChange(NetworkPairingStatus.Disconnected, 0)
            End If

            Thread.Sleep(1000)
        End Try

    End Sub

    ''' <summary>
    ''' An empty clsMain.SlaveIP means no partner: SoloMode is raised and the thread ends without
    ''' connecting.
    ''' </summary>
    Public Sub MasterWorker()
        m_Client = New TcpClient

        Try
            If clsMain.SlaveIP <> "" Then
                m_Client.Connect(clsMain.SlaveIP, Port)
                m_Client.ReceiveTimeout = 5000
                m_Client.SendTimeout = 5000
            Else
                RaiseEvent StatusChange(NetworkPairingStatus.SoloMode, 0)
                Exit Sub
            End If
            ' The master writes its zone count first and then waits for the slave's byte,
            ' mirroring SlaveWorker.
            m_Client.GetStream.WriteByte(CByte(m_ZoneCount))
            m_RemoteZoneCount = m_Client.GetStream.ReadByte
            m_LastCommunication = Date.Now
            m_Connected = True
            While m_Running
                ' All pending messages are drained before sleeping. Any read error falls through
                ' to the Catch and ends the thread.
                While m_Client.Client.Available > 0
                    EvalMessage(m_Client.GetStream)
                End While
                Thread.Sleep(1)
            End While
        Catch ex As Exception
            Console.WriteLine("Master DC")
            Console.WriteLine(ex.Message)
            Console.WriteLine(ex.StackTrace)

            RaiseEvent StatusChange(NetworkPairingStatus.Disconnected, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Reads one frame: a length byte, then exactly that many body bytes, looping because Read may
    ''' return fewer. A zero-byte read means the peer closed, and the exception propagates to the
    ''' worker.
    ''' </summary>
    Private Sub EvalMessage(ByVal ns As NetworkStream)
        m_LastCommunication = Date.Now
        Dim DataRead As Integer = 0
        ' ReadByte returns -1 at end of stream, and converting that to Byte throws. The one-byte
        ' length also caps a body at 255 bytes.
        Dim DataLength As Byte = ns.ReadByte
        Dim data(DataLength - 1) As Byte
        Do While DataRead < DataLength
            Dim Count As Integer = ns.Read(data, DataRead, DataLength - DataRead)
            If Count = 0 Then Throw New IO.EndOfStreamException("Connection closed")
            DataRead += Count
        Loop
        RaiseEvent NewDataIn(DataRead)
        Dim receivedData As New NetworkData(data)
        Select Case receivedData.func
            Case FunctionType.WriteTransmitData
                ' Frames from the peer are written straight to the local CAN bus without changing
                ' the id.
                With receivedData.ev
                    m_LinuxCanDriver.WriteTransmitData(.id, .data)
                End With
            Case FunctionType.ReadEventData
                ' Remote events are only queued here. ReadEventData later re-maps their ids.
                SyncLock m_EventQueue
                    m_EventQueue.Enqueue(receivedData.ev)
                End SyncLock
            Case FunctionType.SendDO
                m_LinuxIO.SetIOValue(receivedData.doData.Chip, receivedData.doData.Offset, receivedData.doData.State)
            Case FunctionType.Phases
                clsMain.SlavePhases = receivedData.Phases
        End Select
    End Sub

    ''' <summary>
    ''' Clearing m_Running ends the worker loops. Stopping the listener unblocks a slave waiting in
    ''' AcceptTcpClient; on the master the listener is Nothing and the exception is swallowed.
    ''' </summary>
    Public Sub StopAll()
        m_Running = False
        Try
            m_Listener.Stop()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Writes the length byte and then the body. A body over 255 bytes fails the Byte conversion
    ''' and lands in the Catch.
    ''' </summary>
    Private Sub SendData(NetData As NetworkData)
        Try
            Dim data() As Byte = NetData.GetBytes
            m_Client.GetStream.WriteByte(data.Length)
            m_Client.GetStream.Write(data, 0, data.Length)
            RaiseEvent NewDataOut(data.Length)
        Catch ex As Exception
            m_Connected = False
            Console.WriteLine("Master Bad DATA")
            Console.WriteLine(ex.Message)
            Console.WriteLine(ex.StackTrace)
            RaiseEvent StatusChange(NetworkPairingStatus.Disconnected, 0)
            ' Only the slave rethrows, which ends SlaveWorker's loop through its Catch; the master
            ' keeps running with m_Connected cleared.
            If Not m_IsMaster Then Throw New Exception("BAD DATA")
        End Try
    End Sub

    ''' <summary>
    ''' Reads only the local IO; remote inputs are not queried over the network.
    ''' </summary>
    Public Function GetIOValue(Chip As Integer, Offset As Integer, ByRef State As Boolean) As Boolean
        Return m_LinuxIO.GetIOValue(Chip, Offset, State)
    End Function

    Public Sub SetIOValue(Chip As Integer, Offset As Integer, State As Boolean)
        ' The master mirrors every output to a connected slave, and the output is set locally in
        ' every case.
        If m_IsMaster AndAlso m_Connected Then
            Dim outputData As New NetworkData
            outputData.doData = New DOData(Chip, Offset, State)
            outputData.func = FunctionType.SendDO
            SendData(outputData)

        End If
        m_LinuxIO.SetIOValue(Chip, Offset, State)

    End Sub

    ''' <summary>
    ''' Routes a CAN frame by zone. The low 7 bits minus 6 give a node number, and numbers above 4
    ''' drop by 2 to skip two ids. Id 0 goes to both units, zones above LocalDIs go to the slave,
    ''' and all others go to the local bus.
    ''' </summary>
    Public Function WriteTransmitData(ByVal id As UInteger, ByVal msg() As Byte) As Integer
        Dim local_cobID As Integer
        local_cobID = id Mod &H80
        local_cobID -= 6
        ' Integer division via Double and CInt rounds half to even: a LocalZoneCount of 6 gives 2,
        ' and 10 also gives 2.
        Dim LocalDIs = CInt(LocalZoneCount / 4)
        Dim RemoteDIs As Integer = CInt(clsMain.SlaveZoneCount / 4)
        Dim CANZone As Integer = local_cobID
        If local_cobID > 4 Then CANZone = local_cobID - 2
        Dim isRemoteTransmit As Boolean = CANZone > LocalDIs
        Dim remooffset As Integer
        If id = 0 Then
            If m_Connected Then
                Dim transmitData As New NetworkData
                transmitData.func = FunctionType.WriteTransmitData
                transmitData.ev = New CanEvent(id, msg)
                SendData(transmitData)
            End If
            Return m_LinuxCanDriver.WriteTransmitData(id, msg)

        ElseIf isRemoteTransmit Then
            If m_Connected Then

                If local_cobID > 4 Then
                    local_cobID -= 2
                    remooffset -= 2
                End If

                remooffset -= LocalDIs
                local_cobID -= LocalDIs
                If local_cobID > 4 Then
                    remooffset += 2
                    local_cobID += 2
                End If
                ' Example with LocalDIs 2 and id &H209: local_cobID 3 and CANZone 3 mark it
                ' remote, remooffset becomes -2, and &H207 is sent.
                id += remooffset
                Dim transmitData As New NetworkData
                transmitData.func = FunctionType.WriteTransmitData
                transmitData.ev = New CanEvent(id, msg)
                SendData(transmitData)
                ' Returns 1 once the frame is handed to the peer, 0 when remote but not connected,
                ' and otherwise the local driver's result.
                Return 1
            Else
                Return 0
            End If
        Else
            Return m_LinuxCanDriver.WriteTransmitData(id, msg)
        End If
    End Function

    ''' <summary>
    ''' Local CAN events take priority. Queued remote events are returned only when the local driver
    ''' has none, one per call.
    ''' </summary>
    Public Function ReadEventData(<System.Runtime.InteropServices.Out> ByRef CanEvent As CanEvent) As Boolean
        Dim LocalDIs As Integer = CInt(LocalZoneCount / 4)
        If m_LinuxCanDriver.ReadEventData(CanEvent) Then Return True
        While m_EventQueue.Count > 0
            SyncLock m_EventQueue
                CanEvent = m_EventQueue.Dequeue
            End SyncLock
            CanEvent.dataSource = Sellator.CanEvent.Source.Remote 'ID korrigieren.
            Dim local_cobID As Integer
            local_cobID = CanEvent.id Mod &H80
            ' Remote events with a low 7-bit id below 7 are dropped, and the loop moves on to the
            ' next queued event.
            If local_cobID < 7 Then Continue While
            local_cobID -= 6
            Dim CANzone As Integer = 0
            If local_cobID > 0 Then
                If local_cobID > 4 Then
                    local_cobID -= 2
                    CANzone -= 2
                End If
                local_cobID += LocalDIs
                CANzone += LocalDIs
                If local_cobID > 4 Then
                    local_cobID += 2
                    CANzone += 2
                End If
                ' This reverses the shift in WriteTransmitData. For example, with LocalDIs 2, a
                ' remote low id of 8 gives local_cobID 2, CANzone 2, and the event is reported
                ' with the id raised by 2.
                CanEvent.id += CANzone
            Else
                Console.WriteLine("Fehler?")
            End If


            Return True
        End While
        Return False
    End Function

    Private Sub m_PingTimer_Tick(sender As Object, e As EventArgs) Handles m_PingTimer.Elapsed


        ' Only a lack of incoming messages counts as silence. m_Connected stays set, so
        ' Disconnected repeats every second until traffic resumes.
        If m_Connected AndAlso m_LastCommunication.AddSeconds(10) < Date.Now Then
            RaiseEvent StatusChange(NetworkPairingStatus.Disconnected, 0)
        End If

    End Sub

    ''' <summary>
    ''' Starts the master thread before initialising CAN. The result reflects only the CAN driver,
    ''' not the network link.
    ''' </summary>
    Public Function Init() As Boolean
        StartMaster()
        Return m_LinuxCanDriver.Init
    End Function

End Class
