' Drives a valve board over TCP with fixed 80-byte packets whose first byte is an
' eCommandIdentifier, and uploads a new board program over FTP when the board's reported version
' differs from a local Version.txt. StartServer starts a background thread that connects, writes
' the shared send queue, reads and evaluates whole packets into NVSCurrentStatus, and reconnects
' after errors or five seconds without a ping answer. The Send methods only enqueue, so the
' watchdog timer (a ping every 500 ms), the configuration timer (every 5 s) and any caller share
' one ThreadSafeQueue with the single reader thread. Each connect and each board restart flags the
' configuration as pending, and the configuration timer then sends it and sets the board ready.
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Windows.Forms
Imports OpenNETCF.Net.Ftp

Public Class NVSController

    ''' <summary>
    ''' Raised on the server or simulation thread, not the UI thread. The Double carries the second
    ''' component's way for Ping, the counter in simulation, -1 or 0 for SetChannel (CInt of a
    ''' Boolean), and 0 otherwise.
    ''' </summary>
    Public Delegate Sub NVSActionEventHandler(EventTyp As eCommandIdentifier, Valve As NVSValve, WayOrTimeOrChannelCount As Double, Errorcode As eErrorCode)
    Public Event NVSAction As NVSActionEventHandler
    ''' <summary>
    ''' Raised on the server thread only when the any-component-running flag changes from one Ping
    ''' packet to the next.
    ''' </summary>
    Public Delegate Sub NVSCycleStartedEventHandler(CycleStarted As Boolean)
    Public Event NVSCycleStarted As NVSCycleStartedEventHandler
    ''' <summary>
    ''' Matches the three components packed into each Ping packet from byte 34 and the three
    ''' allocated in s_NVSCurrentStatus.
    ''' </summary>
    Const MaxComponents As Integer = 3
    ''' <summary>
    ''' Every received packet is read as exactly this many bytes, and every outgoing packet except
    ''' the configuration is built at this size.
    ''' </summary>
    Const PacketSize As Integer = 80

    ''' <summary>
    ''' A Windows Forms timer, so its ticks run on the thread that owns the message loop.
    ''' StartServer enables it and StopServer disables it.
    ''' </summary>
    Private WithEvents m_WatchDog As New Timer
    Private m_MaxChannels As Integer
    Private m_TCPClient As TcpClient
    Private m_ClientThread As System.Threading.Thread
    Private m_LastReceipt As eCommandIdentifier
    Private m_NVSValves As NVSValves
    Private m_Connected As Boolean = False
    Private m_CycleStarted As Boolean
    Private m_ConfigurationAvailable As Boolean = False
    Private m_ErrorType As eErrorCode = eErrorCode.NoError
    Private m_NVSCurrentStatus As s_NVSCurrentStatus
    Private m_ErrorChannel As Integer
    Private m_ErrorFlank As Integer
    Private m_LastReady As Boolean = False
    Private m_IsShutdown As Boolean = False
    Private m_CurrentChannelCount As Integer
    Private m_HastLimiContacts As Boolean
    ''' <summary>
    ''' Starts at construction time, so the first repeated Connect request goes out no sooner than
    ''' two seconds after the object was created.
    ''' </summary>
    Private m_LastConnectTry As Date = Now
    Private m_RestartConfirmed As Boolean = False
    Private m_NVSPort As Integer
    Private m_NVSAddress As String
    ''' <summary>
    ''' Shared between the callers that enqueue packets and the server thread, which is its only
    ''' reader.
    ''' </summary>
    Private m_ToSend As New ThreadSafeQueue
    ''' <summary>
    ''' Refreshed at connect and on each Ping reply. The server loop drops the connection once this
    ''' is more than five seconds old.
    ''' </summary>
    Private m_LastPing As Date
    Private WithEvents m_FTP As FTP
    Private m_UpdateFilePath As String
    ''' <summary>
    ''' Stays 0, which turns program updates off, unless the constructor found Version.txt and all
    ''' four program files and parsed the version.
    ''' </summary>
    Private m_UpdateVersion As Integer = 0
    ''' <summary>
    ''' While True, SendIsReady always sends not-ready and no second FTP update starts.
    ''' </summary>
    Private m_IsFPTRunning As Boolean = False
    ''' <summary>
    ''' Set on each connect, on a Restart reply and by SendConfig. The configuration timer sends the
    ''' configuration and then clears it.
    ''' </summary>
    Private m_ConfigPending As Boolean = False
    Private WithEvents m_ConfigTimer As Timer
    Private m_Type As eControlType
    ''' <summary>
    ''' The maximum sensor way from SendConfig. It goes into the configuration packet times 10 and
    ''' must be nonzero for the way control types.
    ''' </summary>
    Private m_Sensor As Long = 0
    ''' <summary>
    ''' Set by the server thread on a ChangeIP reply and polled by SendNewIP.
    ''' </summary>
    Private m_IpChanged As Object = False
    Private m_IsSimulation As Boolean = False
    Private m_WagoControllerVersion As eWagoControllerType

    ''' <summary>
    ''' The configuration timer starts here and ticks every 5 s, but packets only leave once
    ''' StartServer's thread writes the queue. If Version.txt is missing or not an integer, or any
    ''' program file is missing, m_UpdateVersion stays 0.
    ''' </summary>
    Friend Sub New(IPAdress As String, Port As Integer, MaxChannelCount As Integer, UpdatePath As String, IsSimulation As Boolean)

        m_MaxChannels = MaxChannelCount
        m_NVSCurrentStatus = New s_NVSCurrentStatus(MaxChannelCount)

        m_ConfigTimer = New Timer
        m_ConfigTimer.Interval = 5000
        m_ConfigTimer.Enabled = True
        m_IsSimulation = IsSimulation

        m_NVSPort = Port
        m_NVSAddress = IPAdress

        m_NVSValves = New NVSValves(MaxChannelCount)

        m_UpdateFilePath = System.IO.Path.Combine(UpdatePath, System.IO.Path.Combine("System", "NVS"))

        Try
            Using hFile As StreamReader = File.OpenText(Path.Combine(m_UpdateFilePath, "Version.txt"))

                ' Both program pairs must exist, plain names for the 750_880 and prefixed names
                ' for the 750_890, or the version is not read at all.
                If File.Exists(Path.Combine(m_UpdateFilePath, "DEFAULT.PRG")) And File.Exists(Path.Combine(m_UpdateFilePath, "DEFAULT.CHK")) And
                    File.Exists(Path.Combine(m_UpdateFilePath, "750_890_DEFAULT.PRG")) And File.Exists(Path.Combine(m_UpdateFilePath, "750_890_DEFAULT.CHK")) Then
                    ' The file must hold one integer in the same form as the board version
                    ' compared in EvalMessage. Anything else throws and is swallowed below.
                    m_UpdateVersion = Convert.ToInt32(hFile.ReadToEnd)
                End If
            End Using
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' This is a structure, so assignments such as Channel(x).isOpen in EvalMessage change the
    ''' array element in place. The three fields come from the three bit groups of a Status packet.
    ''' </summary>
    Public Structure s_NVSCurrentChannelStatus
        Dim isOpen As Boolean
        Dim confirmedOpen As Boolean
        Dim confirmedClose As Boolean
    End Structure

    ''' <summary>
    ''' Filled from one 15-byte block of a Ping packet: the state, then time, way and five input
    ''' times, each a 16-bit value with the high byte first.
    ''' </summary>
    Public Class s_Component
        Public Way As Integer
        Public Time As Integer
        Public State As ComponentRuntimeState
        Public InputTimes(4) As Integer
    End Class

    ''' <summary>
    ''' One instance per controller. The server thread writes its fields while other threads read
    ''' them through NVSCurrentStatus.
    ''' </summary>
    Public Class s_NVSCurrentStatus
        Public lastCommunication As Date
        Public currentState As eNVSState
        Public machineClearence As Boolean
        Public Channel() As s_NVSCurrentChannelStatus
        Public Components() As s_Component
        Public DIs(7) As Boolean
        Public WayRaw As Integer
        Public WayPercent As Decimal
        Public WayVoltage As Decimal

        Sub New(channelCount As Integer)
            lastCommunication = Now
            currentState = eNVSState.NotSet
            ReDim Channel(channelCount - 1)
            ' Components(2) gives three entries, matching MaxComponents.
            ReDim Components(2)

            For x = 0 To 2
                Components(x) = New s_Component
            Next

        End Sub

    End Class

    ''' <summary>
    ''' Every member takes the same lock. Dequeue on an empty queue throws, so the server loop
    ''' checks Count first; it is the only reader, so the count cannot drop in between.
    ''' </summary>
    Public Class ThreadSafeQueue

        Private m_InternalQueue As New Queue(Of Byte())
        Private m_Lock As New Object

        Public Function Dequeue() As Byte()
            SyncLock m_Lock
                Return m_InternalQueue.Dequeue()
            End SyncLock
        End Function

        Public Sub Enqueue(item() As Byte)
            SyncLock m_Lock
                m_InternalQueue.Enqueue(item)
            End SyncLock
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                SyncLock m_Lock
                    Return m_InternalQueue.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Rebuilds the queue without the packets whose first byte is b and keeps the rest in
        ''' order. Every queued item must have at least one byte.
        ''' </summary>
        Public Sub ClearWhereFirstByteIs(b As eCommandIdentifier)
            SyncLock m_Lock
                m_InternalQueue = New Queue(Of Byte())(From s In m_InternalQueue Where s(0) <> b)
            End SyncLock
        End Sub

    End Class

    ''' <summary>
    ''' Taken from byte 2 of the last Connect reply and True when that byte is nonzero.
    ''' </summary>
    Public ReadOnly Property HastLimiContacts As Boolean
        Get
            Return m_HastLimiContacts
        End Get
    End Property

    ''' <summary>
    ''' Read from the top three bits of byte 2 of a Ping packet, so the board can send 0 to 7, of
    ''' which only 0 to 5 are named here.
    ''' </summary>
    Public Enum eErrorCode

        NoError = 0
        MissingOpenValve
        MissingCloseValve
        BothValvesOpen
        MissingOpenValveOOP
        MissingCloseValveOOP

    End Enum

    ''' <summary>
    ''' Simulates the board without a socket. It marks itself connected and Ready with 8 channels,
    ''' then every 10 ms counts up and toggles component 0 between Running (until the counter passes
    ''' 1500) and Idle (until it passes 500).
    ''' </summary>
    Private Sub NVSSimulation()

        m_CurrentChannelCount = 8
        m_Connected = True
        m_NVSCurrentStatus.currentState = eNVSState.Ready

        Dim time As Double = 0
        NVSCurrentStatus.Components(0).State = ComponentRuntimeState.Running


        While Not m_IsShutdown
            m_NVSCurrentStatus.lastCommunication = Now

            time += 1

            If time > 1500 And NVSCurrentStatus.Components(0).State = ComponentRuntimeState.Running Then
                time = 0
                NVSCurrentStatus.Components(0).State = ComponentRuntimeState.Idle
            End If

            ' After a switch to Idle the counter is 0, so this check cannot switch back in the
            ' same pass.
            If time > 500 And NVSCurrentStatus.Components(0).State = ComponentRuntimeState.Idle Then
                time = 0
                NVSCurrentStatus.Components(0).State = ComponentRuntimeState.Running
            End If

            NVSCurrentStatus.Components(0).Time = time
            NVSCurrentStatus.Components(0).Way = time

            RaiseEvent NVSAction(eCommandIdentifier.Ping, Nothing, time, eErrorCode.NoError)

            Threading.Thread.Sleep(10)
        End While

    End Sub

    ''' <summary>
    ''' Replaces the address and port given to the constructor before starting.
    ''' </summary>
    Public Sub StartServer(IPAdress As String, Port As Integer)
        m_NVSPort = Port
        m_NVSAddress = IPAdress
        StartServer()
    End Sub

    ''' <summary>
    ''' Each call starts a new thread, and Restart stops the previous one first. The watchdog then
    ''' queues a ping every 500 ms, which the board must answer for the connection to stay up.
    ''' </summary>
    Public Sub StartServer()
        If m_IsSimulation Then
            m_ClientThread = New System.Threading.Thread(AddressOf NVSSimulation)
        Else
            m_ClientThread = New System.Threading.Thread(AddressOf NVSServer)
        End If
        m_ClientThread.Name = "NVSServerThread"
        m_ClientThread.Start()
        m_WatchDog.Interval = 500
        m_WatchDog.Enabled = True
    End Sub

    Public Sub Restart()
        StopServer()
        StartServer()
    End Sub

    ''' <summary>
    ''' Closing the client first makes a blocked read or write on the server thread fail.
    ''' m_IsShutdown is not set here, so StartServer can run the loops again, and the configuration
    ''' timer keeps running.
    ''' </summary>
    Public Sub StopServer()
        m_WatchDog.Enabled = False
        Try
            If m_TCPClient IsNot Nothing Then
                m_TCPClient.Close()
            End If
        Catch ex As Exception

        End Try

        Try
            If m_ClientThread IsNot Nothing Then
                m_ClientThread.Abort()
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The first byte of every packet in both directions. The board replies to Connect with Connect
    ''' or one of the two Connected_ values, which identify its controller type.
    ''' </summary>
    Enum eCommandIdentifier

        NotSend = 0
        Connect = 1
        Configuration = 2
        SetReady = 3
        SetChannel = 4
        SetAllChannels = 6
        ErrorMessage = 8
        Ping = 9
        Status = 10
        ResetError = 11
        ChangeIP = 12
        Restart = 13
        Connected_Wago_750_890 = 30
        Connected_Arduino_V1 = 40

    End Enum

    ''' <summary>
    ''' Each pass of the outer loop makes one TCP connection and repeats until ShutDown. A pass
    ''' queues Connect and flags the configuration as pending so the fresh board receives it. Socket
    ''' and IO errors, including a short read or a ping timeout, clear m_Connected, and every
    ''' failure waits about 2 s before reconnecting.
    ''' </summary>
    Private Sub NVSServer()

        Dim b(PacketSize - 1) As Byte

        While Not m_IsShutdown

            Try

                ' Pings queued while disconnected would otherwise all be written at once to the
                ' new connection.
                m_ToSend.ClearWhereFirstByteIs(eCommandIdentifier.Ping)
                m_TCPClient = New System.Net.Sockets.TcpClient
                m_TCPClient.Connect(m_NVSAddress, m_NVSPort)
                SendConnected()
                m_ConfigPending = True

                ' Stays zero until a Connect reply arrives. The loop below uses it to repeat the
                ' Connect request.
                m_CurrentChannelCount = 0

                Dim LastDataFrame As Boolean = True

                m_LastPing = Now

                Dim nwStream As NetworkStream = m_TCPClient.GetStream

                ' LastDataFrame keeps the loop alive until the first packet arrives, even
                ' while m_Connected is still False. ShutDown ends it.
                While (m_Connected Or LastDataFrame) And Not m_IsShutdown

                    ' Queued packets are written before incoming ones are read, including packets
                    ' other threads add while this runs.
                    While m_ToSend.Count > 0
                        Dim packet() As Byte = m_ToSend.Dequeue
                        nwStream.Write(packet, 0, packet.Count)
                        nwStream.Flush()
                    End While

                    ' Reads only when a full packet is buffered, so one packet is never split
                    ' across two evaluations. A read that returns fewer bytes counts as a broken
                    ' connection.
                    While m_TCPClient.Client.Available >= PacketSize
                        If nwStream.Read(b, 0, PacketSize) <> PacketSize Then
                            Throw New IO.IOException
                        End If
                        EvalMessage(b)
                        LastDataFrame = False
                        m_Connected = True
                    End While

                    ' With no Connect reply, Connect is queued again about every 2 s and written
                    ' on the next pass.
                    If (m_CurrentChannelCount = 0) AndAlso (m_LastConnectTry.AddSeconds(2) < Now) Then
                        SendConnected()
                        m_LastConnectTry = Now
                    End If

                    Threading.Thread.Sleep(1)

                    ' Only Ping replies refresh m_LastPing, so at the 500 ms watchdog rate about
                    ' ten unanswered pings end the connection.
                    If m_LastPing.AddSeconds(5) < Now Then
                        Throw New IO.IOException("Timeout")
                    End If

                End While

            Catch ex As SocketException
                m_Connected = False
                System.Threading.Thread.Sleep(1000)
            Catch ex As IO.IOException
                m_Connected = False
                System.Threading.Thread.Sleep(1000)
            Catch ex As Exception
                System.Threading.Thread.Sleep(1000)
            End Try

            System.Threading.Thread.Sleep(1000)

        End While

    End Sub

    ''' <summary>
    ''' Runs on the server thread for each 80-byte packet and branches on byte 0. Events are raised
    ''' on this thread, and unknown identifiers only refresh lastCommunication and m_LastReceipt.
    ''' </summary>
    Private Sub EvalMessage(b() As Byte)

        m_NVSCurrentStatus.lastCommunication = Now

        ' SendKonfiguration resets this to NotSend.
        m_LastReceipt = b(0)

        Select Case m_LastReceipt
            Case eCommandIdentifier.Configuration
                m_ConfigurationAvailable = True
                RaiseEvent NVSAction(eCommandIdentifier.Configuration, Nothing, 0, eErrorCode.NoError)

            Case eCommandIdentifier.SetChannel
                Console.WriteLine("Channel " & b(1) & vbTab & CBool(b(2)))
                ' b(1) is the channel number, and a nonzero b(2) means open.
                RaiseEvent NVSAction(eCommandIdentifier.SetChannel, m_NVSValves.GetChannelByNo(b(1)), CInt(b(2) <> 0), eErrorCode.NoError)

            Case eCommandIdentifier.Ping

                ' Byte 1 carries the board state in its upper four bits and the digital inputs
                ' in its lower four. For example, 0x29 gives Ready (2).
                m_NVSCurrentStatus.currentState = b(1) >> 4

                ' Status Byte

                Dim DIs As BitArray = BitsToBool(b.Skip(1).Take(1).ToArray)

                ' Bit 0 of the BitArray is the lowest bit of byte 1, so the lower four bits land
                ' reversed in DIs(3) down to DIs(0). For 0x29 (lower bits 1001), DIs(0), DIs(3)
                ' and machineClearence are True.
                NVSCurrentStatus.DIs(0) = DIs(3)       'Vorhalten
                NVSCurrentStatus.DIs(1) = DIs(2)
                NVSCurrentStatus.DIs(2) = DIs(1)
                NVSCurrentStatus.DIs(3) = DIs(0)       'Emergency Stop

                NVSCurrentStatus.machineClearence = DIs(3)

                ' The top three bits give the error type and the low five the flank. For example,
                ' 0x45 (69) gives type 2 (MissingCloseValve) and flank 5.
                m_ErrorType = b(2) >> 5
                m_ErrorFlank = b(2) Mod 32
                m_ErrorChannel = b(3)

                ' A 16-bit value, high byte first, divided by 32768. For example, 0x40 and 0x00
                ' give WayRaw 16384, WayPercent 0.5 and WayVoltage 5.0.
                m_NVSCurrentStatus.WayRaw = b(4) * 256 + b(5)
                m_NVSCurrentStatus.WayPercent = m_NVSCurrentStatus.WayRaw / 32768D
                m_NVSCurrentStatus.WayVoltage = m_NVSCurrentStatus.WayPercent * 10

                ' Kept so NVSCycleStarted is raised only when the running state changes.
                Dim LastCycle As Boolean = m_CycleStarted
                Dim CurrentByte As Integer = 4

                m_CycleStarted = False

                ' Component blocks start at byte 34 and take 15 bytes each, so the three end at
                ' byte 78.
                CurrentByte = 34

                For x = 0 To MaxComponents - 1

                    m_NVSCurrentStatus.Components(x).State = b(CurrentByte)
                    m_NVSCurrentStatus.Components(x).Time = CInt(GetWayOrTimeByHIandLOW(b(CurrentByte + 1), b(CurrentByte + 2)))
                    m_NVSCurrentStatus.Components(x).Way = CInt(GetWayOrTimeByHIandLOW(b(CurrentByte + 3), b(CurrentByte + 4)))
                    CurrentByte += 5

                    For y = 0 To 4
                        m_NVSCurrentStatus.Components(x).InputTimes(y) = CInt(GetWayOrTimeByHIandLOW(b(CurrentByte), b(CurrentByte + 1)))
                        CurrentByte += 2
                    Next

                    If m_NVSCurrentStatus.Components(x).State = ComponentRuntimeState.Running Then
                        m_CycleStarted = True
                    End If

                Next

                If LastCycle <> m_CycleStarted Then RaiseEvent NVSCycleStarted(m_CycleStarted)

                ' Only the second component's way is passed on with the event.
                Dim Wag As Long = NVSCurrentStatus.Components(1).Way

                RaiseEvent NVSAction(eCommandIdentifier.Ping, Nothing, Wag, eErrorCode.NoError)

                ' This keeps the server loop's five-second timeout from firing.
                m_LastPing = Now

            Case eCommandIdentifier.Status

                ' Three 64-bit groups at bytes 1-8, 9-16 and 17-24. Channel x is bit x mod 8 of
                ' byte x \ 8 of its group, so channel 10 is bit 2 of packet byte 2 for isOpen.
                ' m_MaxChannels above 64 would run past the BitArray.
                Dim ChannelStatus As BitArray = BitsToBool(b.Skip(1).Take(1 * 8).ToArray)

                For x = 0 To m_MaxChannels - 1
                    m_NVSCurrentStatus.Channel(x).isOpen = ChannelStatus(x)
                Next

                ChannelStatus = BitsToBool(b.Skip(1 * 9).Take(1 * 8).ToArray)
                For x = 0 To m_MaxChannels - 1
                    m_NVSCurrentStatus.Channel(x).confirmedClose = ChannelStatus(x)
                Next

                ChannelStatus = BitsToBool(b.Skip(1 * 17).Take(1 * 8).ToArray)
                For x = 0 To m_MaxChannels - 1
                    m_NVSCurrentStatus.Channel(x).confirmedOpen = ChannelStatus(x)
                Next

                RaiseEvent NVSAction(eCommandIdentifier.Status, Nothing, 0, eErrorCode.NoError)
            Case eCommandIdentifier.SetReady
                RaiseEvent NVSAction(eCommandIdentifier.SetReady, Nothing, 0, eErrorCode.NoError)
            Case eCommandIdentifier.ResetError
                RaiseEvent NVSAction(eCommandIdentifier.ResetError, Nothing, 0, eErrorCode.NoError)
            Case eCommandIdentifier.ChangeIP
                ' SendNewIP waits for this flag.
                m_IpChanged = True
            Case eCommandIdentifier.Restart

                ' The configuration timer resends the configuration after the board confirms a
                ' restart.
                m_ConfigPending = True
                m_RestartConfirmed = True

            Case eCommandIdentifier.Connect, eCommandIdentifier.Connected_Wago_750_890, eCommandIdentifier.Connected_Arduino_V1

                ' Mapped case by case because Connect is 1 while Wago_750_880 is 0. The other two
                ' enum values equal their identifiers.
                If m_LastReceipt = eCommandIdentifier.Connected_Wago_750_890 Then
                    m_WagoControllerVersion = eWagoControllerType.Wago_750_890
                ElseIf m_LastReceipt = eCommandIdentifier.Connect Then
                    m_WagoControllerVersion = eWagoControllerType.Wago_750_880
                ElseIf m_LastReceipt = eCommandIdentifier.Connected_Arduino_V1 Then
                    m_WagoControllerVersion = eWagoControllerType.Connected_Arduino_V1
                End If

                ' A nonzero count stops the server loop from repeating Connect.
                m_CurrentChannelCount = b(1)

                m_Connected = True
                m_NVSCurrentStatus.currentState = b(3)
                m_NVSCurrentStatus.lastCommunication = Now
                m_HastLimiContacts = (b(2) <> 0)

                ' The board version is b(4) * 100 + b(5). For example, 3 and 12 give 312,
                ' compared with Version.txt; without a version from it (0) nothing is updated.
                ' Only the two Wago types are updated, never the Arduino.
                If m_UpdateVersion <> 0 And (b(4) * 100 + b(5) <> m_UpdateVersion) And (m_WagoControllerVersion = eWagoControllerType.Wago_750_880 Or m_WagoControllerVersion = eWagoControllerType.Wago_750_890) Then
                    UpdateWagoProgram()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Joins two bytes, high byte first, into 0 to 65535. For example, 0x01 and 0x2C give 300.
    ''' </summary>
    Private Function GetWayOrTimeByHIandLOW(HI_Byte As Byte, LOW_Byte As Byte) As Double
        Return HI_Byte * 256 + LOW_Byte
    End Function

    ''' <summary>
    ''' Bit i of the result is bit i mod 8 of byte i \ 8, counting from the lowest bit.
    ''' </summary>
    Private Function BitsToBool(b() As Byte) As BitArray
        Return New BitArray(b)
    End Function

    Public ReadOnly Property ConfigPending As Boolean
        Get
            Return m_ConfigPending
        End Get
    End Property

    Public ReadOnly Property IsFptRunningProperty As Boolean
        Get
            Return m_IsFPTRunning
        End Get
    End Property

    Public ReadOnly Property IsFptRunning As Boolean
        Get
            Return m_IsFPTRunning
        End Get
    End Property

    ''' <summary>
    ''' Only enqueues a ping; the server thread writes it.
    ''' </summary>
    Private Sub m_WatchDog_Tick(sender As Object, e As EventArgs) Handles m_WatchDog.Tick
        SendPing()
    End Sub

    Public ReadOnly Property NVSValves As NVSValves
        Get
            Return m_NVSValves
        End Get
    End Property


    ''' <summary>
    ''' Becomes True on the first packet or a Connect reply and is cleared by socket or IO errors in
    ''' the server loop.
    ''' </summary>
    Public ReadOnly Property isConnected As Boolean
        Get
            isConnected = m_Connected
        End Get
    End Property


    Public ReadOnly Property isCycleStarted As Boolean
        Get
            Return m_CycleStarted
        End Get
    End Property

    Public ReadOnly Property isConfigurationAvailable As Boolean
        Get
            Return m_ConfigurationAvailable
        End Get
    End Property

    Public ReadOnly Property NVSCurrentStatus As s_NVSCurrentStatus
        Get
            Return m_NVSCurrentStatus
        End Get
    End Property

    Public ReadOnly Property ErrorType As eErrorCode
        Get
            Return m_ErrorType
        End Get
    End Property

    Public ReadOnly Property ErrorChannel As Integer
        Get
            Return m_ErrorChannel
        End Get
    End Property

    ''' <summary>
    ''' Read from the upper four bits of Ping byte 1 and from byte 3 of a Connect reply.
    ''' </summary>
    Enum eNVSState
        NotSet = -1
        InitInProcess = 0       'Dieser Zustand ist aktiv, bis alle Ventile geschlossen wurden
        WaitForReady = 1        'Dieser Zustand ist aktiv, sobald die Speicherung einer Kinematik abgeschlossen ist
        Ready = 2               'Das NVS Board bestätigt seine Freigabe - die Steuerung der Maschine kann beginnen
        NVSError = 3            'Ein Fehlerfall ist vorhanden. Der Fehlertyp sowie der Kanal werden in weiteren Bits abgelegt
    End Enum

    ''' <summary>
    ''' SendKonfiguration accepts the way types only when the sensor way is nonzero.
    ''' </summary>
    Enum eControlType
        Time_WithoutEndContacts
        Way_WithoutEndContacts
        Time_WithEndContacts
        Way_WithEndContacts
    End Enum

    ''' <summary>
    ''' Cast directly from the state byte of each component block.
    ''' </summary>
    Enum ComponentRuntimeState
        Idle
        Running
        ComponentError
    End Enum

    Enum eStepType
        None
        Time_Relative
        Way_Relative
    End Enum

    ''' <summary>
    ''' The values 30 and 40 equal the matching Connected_ identifiers.
    ''' </summary>
    Enum eWagoControllerType
        Wago_750_880
        Wago_750_890 = 30
        Connected_Arduino_V1 = 40
    End Enum

    Public ReadOnly Property ErrorFlank As Integer
        Get
            Return m_ErrorFlank
        End Get
    End Property

    ''' <summary>
    ''' Both background loops check this flag and end after their current step. Nothing in this
    ''' class clears it, so threads started later by StartServer end at once.
    ''' </summary>
    Public Sub ShutDown()
        m_IsShutdown = True
    End Sub

    ''' <summary>
    ''' Zero until a Connect reply arrives, and reset to 0 after a failed FTP update.
    ''' </summary>
    Public ReadOnly Property ChannelCount As Integer
        Get
            Return m_CurrentChannelCount
        End Get

    End Property

    ''' <summary>
    ''' Each outgoing packet is 80 bytes, and every byte it does not set stays zero.
    ''' </summary>
    Public Sub SendConnected()
        Dim b(79) As Byte
        b(0) = eCommandIdentifier.Connect
        m_ToSend.Enqueue(b)
    End Sub

    ''' <summary>
    ''' Sends only when the value changes, or again to repeat ready while the board waits in
    ''' WaitForReady. CByte(True) is 255, so a ready request sends 255. While a configuration is
    ''' pending the packet carries 0, yet m_LastReady still records the requested value.
    ''' </summary>
    Public Sub SendIsReady(setReady As Boolean)

        If m_IsFPTRunning Then setReady = False

        If (m_LastReady <> setReady) Or (setReady And m_NVSCurrentStatus.currentState = eNVSState.WaitForReady) Then
            m_LastReady = setReady
            Dim b(79) As Byte
            b(0) = eCommandIdentifier.SetReady
            If m_ConfigPending Then
                b(1) = 0
            Else
                b(1) = CByte(setReady)
            End If
            m_ToSend.Enqueue(b)
        End If

    End Sub

    ''' <summary>
    ''' A ChannelNo outside 0 to 255 throws an overflow on the assignment, and open goes out as 255
    ''' or 0.
    ''' </summary>
    Public Sub SendSetChannel(ChannelNo As Integer, open As Boolean)
        Dim b(79) As Byte
        b(0) = eCommandIdentifier.SetChannel '4
        b(1) = ChannelNo
        b(2) = CByte(open)
        m_ToSend.Enqueue(b)

    End Sub

    ''' <summary>
    ''' EvalMessage handles no reply to this identifier.
    ''' </summary>
    Public Sub SendSetAllChannels(Component As Integer, open As Boolean)
        Dim b(79) As Byte
        b(0) = eCommandIdentifier.SetAllChannels
        b(1) = Component
        b(2) = CByte(open)
        m_ToSend.Enqueue(b)

    End Sub

    Public Sub SendPing()
        Dim b(79) As Byte
        b(0) = eCommandIdentifier.Ping
        m_ToSend.Enqueue(b)
    End Sub

    ''' <summary>
    ''' Sent after a program upload. The board's Restart reply flags the configuration as pending
    ''' again.
    ''' </summary>
    Public Sub SendRestart()
        Dim b(79) As Byte
        b(0) = eCommandIdentifier.Restart
        m_ToSend.Enqueue(b)
    End Sub

    ''' <summary>
    ''' Blocks the caller for about 5 s at most (101 checks, 50 ms apart) until the server thread
    ''' sees the ChangeIP reply, then returns True, or False on timeout. IPAddress.Parse throws on
    ''' bad text, and each address must be IPv4 so its four bytes fit at bytes 1, 5 and 9.
    ''' </summary>
    Public Function SendNewIP(NewIPAddress As String, NewSubnetMask As String, NewDefaultGateway As String) As Boolean
        Dim B(79) As Byte
        Dim IP As IPAddress = IPAddress.Parse(NewIPAddress)
        Dim Subnet As IPAddress = IPAddress.Parse(NewSubnetMask)
        Dim GW As IPAddress = IPAddress.Parse(NewDefaultGateway)
        B(0) = eCommandIdentifier.ChangeIP
        IP.GetAddressBytes.CopyTo(B, 1)
        Subnet.GetAddressBytes.CopyTo(B, 5)
        GW.GetAddressBytes.CopyTo(B, 9)
        m_ToSend.Enqueue(B)
        m_IpChanged = False
        m_RestartConfirmed = False

        For x = 0 To 100
            If m_IpChanged Then
                Return True
            End If

            System.Threading.Thread.Sleep(50)
        Next

        Return False

    End Function

    ''' <summary>
    ''' Queues not-ready, then one 4018-byte configuration packet, larger than PacketSize, which
    ''' GetWagoArray fills from the valves for the control type. Throwing for a way type with zero
    ''' sensor way exits the timer tick before m_ConfigPending is cleared.
    ''' </summary>
    Private Function SendKonfiguration()

        SendIsReady(False)

        ' And binds tighter than Or, so the time types always pass and the way types pass only
        ' with a nonzero m_Sensor.
        If m_Type = eControlType.Time_WithoutEndContacts Or _
            m_Type = eControlType.Time_WithEndContacts Or _
            m_Type = eControlType.Way_WithoutEndContacts And m_Sensor <> 0 Or _
            m_Type = eControlType.Way_WithEndContacts And m_Sensor <> 0 Then


            If m_NVSValves IsNot Nothing Then
                m_LastReceipt = eCommandIdentifier.NotSend
                Dim b(4017) As Byte
                b(0) = eCommandIdentifier.Configuration '2
                ' On a little-endian machine, index 1 of BitConverter.GetBytes is the high byte,
                ' so 500 (0x01F4) goes out as 0x01, 0xF4.
                b(1) = BitConverter.GetBytes(500)(1)
                b(2) = BitConverter.GetBytes(500)(0)
                ' For example, m_Sensor 300 gives 3000 (0x0BB8), so b(3) is 0x0B and b(4) is 0xB8.
                ' Only the low 16 bits of the product are sent.
                b(3) = BitConverter.GetBytes(CInt(m_Sensor * 10))(1)         '10mms pro Inkrement
                b(4) = BitConverter.GetBytes(CInt(m_Sensor * 10))(0)
                b(5) = 2
                b(6) = &H83
                ' Bytes 7 to 11 get the values 2 to 6.
                For x = 7 To 7 + 4
                    b(x) = x - 5
                Next

                m_NVSValves.GetWagoArray(b, m_Type)
                m_ToSend.Enqueue(b)
            Else
                Throw New Exception("NVS not connected!")
            End If
        Else
            Throw New Exception("Invalid control type information!")
        End If

        m_ErrorType = eErrorCode.NoError
        Return True
    End Function

    ''' <summary>
    ''' Only stores the settings and flags them as pending. The configuration timer sends them
    ''' within 5 s, so errors from SendKonfiguration surface there and not here.
    ''' </summary>
    Public Sub SendConfig(ControlType As eControlType, Optional MaxSensorWayMM As Long = 0)

        m_Sensor = MaxSensorWayMM
        m_Type = ControlType
        m_ConfigPending = True
        SendIsReady(False)

    End Sub

    ''' <summary>
    ''' Starts an asynchronous FTP connect to the board's address, and the upload continues in
    ''' FTP_Connected when the Connected event fires. If the connect cannot start, m_IsFPTRunning is
    ''' cleared so a later Connect reply can try again.
    ''' </summary>
    Private Sub UpdateNVSProgram()

        m_FTP = New FTP(m_NVSAddress)

        Try

            m_FTP.BeginConnect("admin", "YOUR_FTP_PASSWORD")
        Catch ex As Exception
            m_IsFPTRunning = False
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Called from EvalMessage on the server thread. Returns False when this board type's files are
    ''' missing, and True otherwise, also while an update is already running, when nothing new
    ''' starts.
    ''' </summary>
    Private Function UpdateWagoProgram() As Boolean

        ' The files of the board's type, as FTP_Connected uploads them.
        Dim Prefix As String = If(m_WagoControllerVersion = eWagoControllerType.Wago_750_890, "750_890_", "")
        If Not File.Exists(Path.Combine(m_UpdateFilePath, Prefix & "DEFAULT.CHK")) Or Not File.Exists(Path.Combine(m_UpdateFilePath, Prefix & "DEFAULT.PRG")) Then
            Return False
        End If

        If Not m_IsFPTRunning Then
            ' Set before starting so SendIsReady sends not-ready and further version mismatches
            ' don't start a second transfer.
            m_IsFPTRunning = True
            SendIsReady(False)
            UpdateNVSProgram()
        End If

        Return True

    End Function

    ''' <summary>
    ''' Replaces DEFAULT.CHK and DEFAULT.PRG in the board's PLC folder with the local files for its
    ''' controller type, always under the plain names and CHK first, then asks the board to restart.
    ''' A failure is logged, clears m_IsFPTRunning and zeroes the channel count.
    ''' </summary>
    Private Sub FTP_Connected() Handles m_FTP.Connected

        Try

            m_FTP.ConnectionTimeout = 60000
            m_FTP.BufferSize = 60000

            m_FTP.ChangeDirectory("PLC")

            Dim Content As String = m_FTP.GetFileList(False)

            Dim CHKUpdateFile As String = ""
            Dim PRGUpdateFile As String = ""

            Select Case m_WagoControllerVersion

                Case eWagoControllerType.Wago_750_880
                    PRGUpdateFile = "DEFAULT.PRG"
                    CHKUpdateFile = "DEFAULT.CHK"
                Case eWagoControllerType.Wago_750_890
                    PRGUpdateFile = "750_890_DEFAULT.PRG"
                    CHKUpdateFile = "750_890_DEFAULT.CHK"
            End Select

            ' Files are deleted only when their name appears in the listing text, so a board
            ' without them does not fail here.
            If Content.Contains("DEFAULT.PRG") Then m_FTP.DeleteFile("DEFAULT.PRG")

            If Content.Contains("DEFAULT.CHK") Then m_FTP.DeleteFile("DEFAULT.CHK")

            m_FTP.TransferType = 0

            Dim hFile As FileStream = File.OpenRead(Path.Combine(m_UpdateFilePath, CHKUpdateFile))
            m_FTP.SendFile(hFile, "DEFAULT.CHK")
            hFile.Close()

            hFile = File.OpenRead(Path.Combine(m_UpdateFilePath, PRGUpdateFile))
            m_FTP.SendFile(hFile, "DEFAULT.PRG")
            hFile.Close()

            m_FTP.Disconnect()
            ' Cleared before the restart request so ready can be sent again once the configuration
            ' goes out.
            m_IsFPTRunning = False
            SendRestart()

        Catch ex As Exception
            m_IsFPTRunning = False
            CentralLog.Log(CentralLog.eSeverity.Fatal, CentralLog.eCategory.Hardware, "NVS program update: " & ex.ToString)
            ' Connect is asked again, and the board's version answer starts a new update.
            m_CurrentChannelCount = 0
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Clears the local error at once, without waiting for the board. If the last request was
    ''' ready, it is queued again after ResetError, so the board receives the two in that order.
    ''' </summary>
    Public Sub AcknowledgeError()

        m_ErrorType = eErrorCode.NoError

        Dim b(79) As Byte
        b(0) = eCommandIdentifier.ResetError '11
        m_ToSend.Enqueue(b)

        If m_LastReady Then

            Dim b2(79) As Byte
            b2(0) = eCommandIdentifier.SetReady '3
            b2(1) = CByte(m_LastReady)
            m_ToSend.Enqueue(b2)
        End If

    End Sub

    ''' <summary>
    ''' The order matters. SendKonfiguration sets m_LastReady to False while the flag is still set,
    ''' and clearing the flag first makes SendIsReady(True) see a change and send 255. During an FTP
    ''' update that call becomes not-ready, equals m_LastReady and sends nothing.
    ''' </summary>
    Private Sub m_ConfigTimer_Tick(sender As Object, e As EventArgs) Handles m_ConfigTimer.Tick

        If m_ConfigPending Then

            SendKonfiguration()

            m_ConfigPending = False

            SendIsReady(True)


        End If

    End Sub

End Class
