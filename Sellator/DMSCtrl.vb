' Drives a measurement box over a TCP text protocol. A background thread connects, writes queued
' command lines and reads reply lines, and each data reply adds sixteen values to the DmsData
' channels before ChangedValues is raised. Public calls such as SystemBeat, ExternCylce,
' ChangedRunMode, SetDO and SetNewIP send commands only by enqueueing lines into m_ToSend, which
' the client thread drains before each read pass. Replies update shared state (reported run mode,
' versions, connection flags, hold flag) that later commands and CheckIfResetNeeded read. With
' IsSimulation set, a WinForms timer replaces the connection and generates synthetic curves in the
' same channels.
Option Explicit On
Imports System.Net.Sockets
Imports System.Threading
Imports System.IO

Public Class DMSCtrl
    Private Const UseGen = 2

    '*** Test-Variablen ****************************************************************************
    Private WithEvents Test_Timer As New System.Windows.Forms.Timer
    Private Test_Time As Date = New Date()
    Private Test_pos As Integer = 0
    Private Test_Random As New Random
    Private Test_Dic As New Dictionary(Of DMSChannel, Decimal)
    ''' <summary>
    ''' Channel number, 0 or 1 as drawn by RestSimulation, whose simulated curve gets an extra swing
    ''' between steps 181 and 220.
    ''' </summary>
    Private m_BadOne As Integer = 0

    Private Enum eCommandIdentifier As Integer
        Run = 0
        SetSomething = 1
        ResetSomething = 2
        Data = 3
        Version = 4
    End Enum

    ''' <summary>
    ''' SendRunMode writes the numeric value of a member into the IHMRUN command, and EvalMessage
    ''' casts the received number straight back to this type.
    ''' </summary>
    Public Enum eDMSMode As Integer         '**** WERTE VON DER DMS NICHT VERÄNDERN ****
        Off = 0
        'All IO’s of the DMS are off and the data measurement is paused.

        Running = 1
        'This is the normal operating mode. The configured SPLC program is running and writing the status of inputs and outputs to the HMI

        WaitForStart = 2
        'In this mode also digital outputs are set off (same as mode 0), and the external SPLC program is paused.

        ExternStarted = 3
        'Pause but not off. This mode could be used to run the DMS external (independently). In this mode all IO’s carrying messages from or to the HMI are ignored (only IO12 for start / stop is NOT ignored). New set messages from the HMI are completed but not transmitted after the mode changes to pause

        Pause = 4
        'Reset to Off Mode, when Setup Procedure is completed.

        Reset = 5
    End Enum

    ''' <summary>
    ''' Outgoing commands are framed as start sign, tag, comma-separated fields each followed by a
    ''' comma, then CR LF, e.g. "$IHMSET,3,1," plus CR LF.
    ''' </summary>
    Private Const START_String = "$"
    Private Const STOP_String = vbCrLf
    Private Const DELIMITER_String = ","

    Private Const m_BufferSize As Integer = 1500
    ''' <summary>
    ''' Defaults used by DMSServer until the public StartServer overwrites address and port.
    ''' </summary>
    Private m_IPAdress As String = "10.0.101.248"
    Private m_SubNetMask As String = "255.255.255.0"
    Private m_AdditionalIPs As Integer = 0
    Private m_Port As Integer = 7360
    Private m_ClientThread As Thread

    Private m_TCPClient As TcpClient
    Private m_TextWriter As TextWriter
    Private m_TextReader As TextReader
    Private m_IsShutdown As Boolean = False
    ''' <summary>
    ''' Set when the socket connects and on a version reply; cleared by any socket error or message
    ''' parse failure. isConnected also needs m_ConfirmedConnected, which is set only after a line
    ''' has actually been received.
    ''' </summary>
    Private m_Connected As Boolean = False
    Private m_ConfirmedConnected As Boolean = False

    Private m_LastPingRecieved As DateTime
    ''' <summary>
    ''' Holds an Environment.TickCount value in milliseconds, so the keepalive check compares tick
    ''' differences rather than wall-clock times.
    ''' </summary>
    Private m_LastPingSent As Integer
    ' Filled from the UI thread and drained by the client thread, so it is synchronized.
    Private m_ToSend As Queue = Queue.Synchronized(New Queue)

    Private m_HardwareVersion As String
    Private m_SoftwareVersion As String

    ''' <summary>
    ''' Mode last reported by the box in an IHMRUN reply, not the mode last sent. SystemBeat
    ''' compares against it, so a request is sent again on every beat until the box confirms it.
    ''' </summary>
    Private m_DMSRunMode As eDMSMode = eDMSMode.Off
    ''' <summary>
    ''' Counts data lines, or simulation ticks, since the last reset; CheckIfResetNeeded compares it
    ''' with the cycle limit.
    ''' </summary>
    Private m_DataCount As Integer
    ''' <summary>
    ''' Set by ExternCylce; makes a WaitForStart beat request Running instead.
    ''' </summary>
    Private m_StartFromNVS As Boolean = False

    ''' <summary>
    ''' Stored by ChangedRunMode together with m_NVSDefined and replayed on every reconnect and by
    ''' CheckIfResetNeeded.
    ''' </summary>
    Private m_ZonesOn As Boolean = False

    Private DEBUGLOG As Boolean = False
    Private DEBUG_Buffer As New List(Of String)

    Private m_NVSDefined As Boolean
    ''' <summary>
    ''' Set when the box reports WaitForStart or Off; the next data line or tick first moves the
    ''' current values to history, so a new cycle starts on a fresh record.
    ''' </summary>
    Private m_HoldValues As Boolean = False
    ''' <summary>
    ''' Set by the client thread on an IHMIP reply and polled by SetNewIP.
    ''' </summary>
    Private m_ChangeIPWorked As Boolean
    Private m_BadUp As Boolean

    Private m_isSimulation As Boolean = False
    Public Property IsSimulation() As Boolean
        Get
            Return m_isSimulation
        End Get
        Set(ByVal value As Boolean)
            m_isSimulation = value
        End Set
    End Property

    '*************** Events *******************************************
    Event ChangedValues(reset As Boolean)
    Event InputChanged(Port As Integer, isActive As Boolean)
    Event NewConnection()

    ''' <summary>
    ''' Placeholder returned by the getter until a real DMSData is assigned, so calls made before
    ''' assignment do not hit Nothing.
    ''' </summary>
    Private _DummyDMSData As Object = New DMSData

    Private _DmsData
    Public Property m_DmsData() As DMSData
        Set(ByVal Value As DMSData)
            ' The setter discards the placeholder, so after the first assignment the getter
            ' returns whatever was last set.
            _DmsData = Value
            _DummyDMSData = Nothing
        End Set
        Private Get
            If IsNothing(_DmsData) Then
                Return _DummyDMSData
            Else
                Return CType(_DmsData, DMSData)
            End If
        End Get
    End Property

    ''' <summary>
    ''' In simulation only the 20 ms timer is started, and no thread or socket is used; otherwise
    ''' the private StartServer restarts the client thread.
    ''' </summary>
    Public Sub StartServer(IPAdress As String, Port As Integer)
        m_Port = Port
        m_IPAdress = IPAdress
        If m_isSimulation Then
            Test_Timer.Interval = 20
            Test_Timer.Enabled = True
        Else
            StartServer()
        End If
    End Sub

    Private Sub StartServer()

        ' Ends any earlier socket and client thread before a new thread starts.
        StopServer()

        If m_isSimulation Then
            Test_Timer.Interval = 20
            Test_Timer.Enabled = True
        Else
            m_ClientThread = New Thread(AddressOf DMSServer)
            m_ClientThread.Name = "DMSClientThread"
            m_ClientThread.Start()
        End If
    End Sub


    ''' <summary>
    ''' Close and abort errors are swallowed. In simulation nothing happens here, and the timer
    ''' stops only through SendRunMode(Off).
    ''' </summary>
    Public Sub StopServer()
        If Not m_isSimulation Then

            Try
                If Not m_TCPClient Is Nothing Then
                    m_TCPClient.Close()
                End If
            Catch ex As Exception

            End Try
            Try
                If Not m_ClientThread Is Nothing Then
                    m_ClientThread.Abort()
                End If
            Catch ex As Exception

            End Try

        End If
    End Sub

    ''' <summary>
    ''' Called repeatedly with the wanted mode; only Running and WaitForStart are acted on. Whenever
    ''' a command is sent, current data moves to history and the count restarts. Example: wanted
    ''' WaitForStart, m_StartFromNVS True, box reporting Off, so Running is sent.
    ''' </summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1303")> _
    Public Sub SystemBeat(DMSRunMode As eDMSMode, eOperationMode As DeviceZone.eOperationMode)
        Select Case DMSRunMode
            Case eDMSMode.Running
                If m_DMSRunMode <> eDMSMode.Running Then
                    SendRunMode(eDMSMode.Running)
                    m_DmsData.MoveToHistory()
                    m_DataCount = 0
                End If
            Case eDMSMode.WaitForStart
                If m_StartFromNVS Then
                    If m_DMSRunMode <> eDMSMode.Running Then
                        SendRunMode(eDMSMode.Running)
                        m_DmsData.MoveToHistory()
                        m_DataCount = 0
                    End If
                Else
                    ' A box already in WaitForStart or ExternStarted counts as waiting, so nothing
                    ' is sent.
                    If Not m_DMSRunMode = eDMSMode.WaitForStart And Not m_DMSRunMode = eDMSMode.ExternStarted Then
                        SendRunMode(eDMSMode.WaitForStart)
                        m_DmsData.MoveToHistory()
                        m_DataCount = 0
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Commands are enqueued only while connected; requests made while disconnected are dropped,
    ''' not kept for later. Example: Running gives "$IHMRUN,1," plus CR LF. In simulation, Off stops
    ''' the timer and reseeds the curves, and any other mode restarts the timer.
    ''' </summary>
    Private Sub SendRunMode(dmsRunMode As eDMSMode)
        If m_Connected = True Then
            m_ToSend.Enqueue(START_String & "IHMRUN" & DELIMITER_String & dmsRunMode & DELIMITER_String & STOP_String)  ' see DMS documentation (chapter runMode)
            If dmsRunMode = eDMSMode.Off Then m_DataCount = 0
        End If

        If m_isSimulation Then
            If dmsRunMode = eDMSMode.Off Then
                Test_Timer.Enabled = False
                RestSimulation()
            Else
                Test_Timer.Enabled = True
            End If
        End If
    End Sub


    ''' <summary>
    ''' Dropped when not connected. Example: SetDO(3, True) enqueues "$IHMSET,3,1," plus CR LF.
    ''' </summary>
    Public Sub SetDO(OutputNO As Integer, close As Boolean)
        If m_Connected Then
            Me.m_ToSend.Enqueue(START_String & "IHMSET" & DELIMITER_String & OutputNO & DELIMITER_String & IIf(close, 1, 0) & DELIMITER_String & STOP_String)  ' see DMS documentation (chapter runMode)
        End If
    End Sub

    ''' <summary>
    ''' Reconnect loop on its own thread. Each pass connects, sends a version query, replays the
    ''' zone settings and then alternates between writing queued lines and reading replies until the
    ''' connection fails.
    ''' </summary>
    Private Sub DMSServer()
        Do Until (Me.m_IsShutdown)
            Try
                Me.m_TCPClient = New TcpClient
                ' The timeouts make a blocked write or read throw, which leads into the catch
                ' blocks and a reconnect.
                Me.m_TCPClient.SendTimeout = 5000
                Me.m_TCPClient.ReceiveTimeout = 5000


                Me.m_TCPClient.Connect(m_IPAdress, m_Port)


                m_TextReader = New StreamReader(Me.m_TCPClient.GetStream)
                m_TextWriter = New StreamWriter(Me.m_TCPClient.GetStream)

                ' Its reply fills the version fields, and the first received line sets
                ' m_ConfirmedConnected.
                m_TextWriter.Write(START_String & "IHMVER" & DELIMITER_String & "?" & DELIMITER_String & STOP_String)
                Thread.Sleep(50)
                m_TextWriter.Flush()

                ' Set before any reply so that the SendRunMode calls made by ChangedRunMode below
                ' are queued rather than dropped.
                m_Connected = True
                m_LastPingRecieved = Date.Now

                ChangedRunMode(m_ZonesOn, m_NVSDefined)

                RaiseEvent NewConnection()

                ' Also ends without an exception when EvalMessage clears m_Connected after a bad
                ' line; the socket is then closed below and a new connection is made.
                Do Until m_Connected = False
                    Do While m_ToSend.Count > 0
                        Dim line As String
                        line = m_ToSend.Dequeue
                        m_TextWriter.Write(line)
                        m_TextWriter.Flush()

                        m_TCPClient.GetStream.Flush()
                        Thread.Sleep(10)
                    Loop

                    Do While m_TCPClient.GetStream.DataAvailable
                        EvalMessage(m_TextReader.ReadLine)
                        ' Any received line, of any tag, counts as a sign of life.
                        m_LastPingRecieved = Date.Now
                        CheckIfResetNeeded()
                        m_ConfirmedConnected = True
                    Loop

                    Thread.Sleep(1)

                    ' Ten seconds without a received line is treated as a lost connection.
                    If m_LastPingRecieved.AddSeconds(10) < Date.Now Then
                        Throw New IOException("Disconnected")
                    End If

                    ' After one second of silence a version query is queued as a keepalive, at
                    ' most once per 1000 ms. Example: last line at 0 s, query at about 1.0 s; if
                    ' still silent at 10 s, the thread reconnects.
                    If m_LastPingRecieved.AddSeconds(1) < Date.Now AndAlso Environment.TickCount - m_LastPingSent > 1000 Then
                        m_LastPingSent = Environment.TickCount
                        m_ToSend.Enqueue(START_String & "IHMVER" & DELIMITER_String & "?" & DELIMITER_String & STOP_String)
                    End If
                Loop

            Catch sockEx As SocketException
                ' All three handlers clear both flags and wait one second before logging, so a
                ' dead box is retried about once per second plus connect time.
                m_Connected = False
                m_ConfirmedConnected = False
                Thread.Sleep(1000)
                CentralLog.Log(CentralLog.eSeverity.Fatal, CentralLog.eCategory.Hardware, "SocketException: " & sockEx.ToString)
            Catch ioEx As IOException
                m_Connected = False
                m_ConfirmedConnected = False
                Thread.Sleep(1000)

                CentralLog.Log(CentralLog.eSeverity.Fatal, CentralLog.eCategory.Hardware, "IOException: " & ioEx.ToString)
            Catch ex As Exception
                m_Connected = False
                m_ConfirmedConnected = False
                Thread.Sleep(1000)

                CentralLog.Log(CentralLog.eSeverity.Fatal, CentralLog.eCategory.Hardware, "Exception: " & ex.ToString)
            End Try

            ' Runs after every pass, normal or failed, so each new TcpClient replaces a closed
            ' one.
            Try
                Me.m_TCPClient.Close()
            Catch ex As Exception
                CentralLog.Log(CentralLog.eSeverity.Fatal, CentralLog.eCategory.Hardware, "Close: " & ex.ToString)
            End Try
        Loop
    End Sub

    Public ReadOnly Property isConnected As Boolean
        Get
            ' True only when the socket is up and at least one line has been received on it.
            Return m_Connected And m_ConfirmedConnected
        End Get
    End Property


    ''' <summary>
    ''' Lines not starting with "$IHM" are ignored. The tag is field 0 after splitting on commas.
    ''' Any exception clears m_Connected, which ends the client loop and forces a reconnect. Events
    ''' raised here run on the client thread.
    ''' </summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1303")> _
    Private Sub EvalMessage(s As String)
        If s.StartsWith("$IHM") Then
            Dim myValues = s.Split(",")
            Dim x As Integer

            If Not myValues Is Nothing Then
                Try
                    Select Case myValues(0)

                        ' Example: "$IHMDAT" followed by sixteen comma-separated numbers; field n
                        ' goes to channel n-1.
                        Case "$IHMDAT"
                            If m_HoldValues Then
                                m_HoldValues = False
                                m_DmsData.MoveToHistory()
                            End If

                            m_DataCount += 1
                            For x = 0 To 15
                                ' A data line needs the tag plus sixteen values. A shorter
                                ' line throws and goes to the handler below. The box writes a
                                ' dot as decimal point, whatever the culture here.
                                Dim newValue As Decimal = Decimal.Parse(myValues(1 + x), Globalization.CultureInfo.InvariantCulture)
                                m_DmsData.AllChannels(x).AppendToCurrentValue(newValue)
                            Next

                            RaiseEvent ChangedValues(False)

                        Case "$IHMRUN"
                            ' Values outside the enum are stored as they come, since the cast does
                            ' not check them.
                            m_DMSRunMode = CInt(myValues(1))
                            If m_DMSRunMode = eDMSMode.WaitForStart Or m_DMSRunMode = eDMSMode.Off Then
                                m_HoldValues = True
                            End If


                        Case "$IHMVER"
                            m_Connected = True
                            ' Fields 1 and 2 carry hardware and software version.
                            m_HardwareVersion = myValues(1)
                            m_SoftwareVersion = myValues(2)

                        ' Inputs are numbered from 1 and a value of 0 means active. Example:
                        ' "$IHMGET,12,0" sets DIs(11) to True.
                        Case "$IHMGET"
                            Dim DINr As Integer = Convert.ToInt32(myValues(1))
                            Dim isActive As Boolean = (Convert.ToInt32(myValues(2)) = 0)
                            RaiseEvent ChangedValues(False)
                            m_DmsData.DIs(DINr - 1) = isActive

                        Case "$IHMIP"
                            m_ChangeIPWorked = True

                        ' SET and RESET acknowledgements are accepted and ignored.
                        Case "$IHMSET"

                        Case "$IHMRESET"

                    End Select
                Catch ex As Exception
                    m_Connected = False
                    CentralLog.Log(CentralLog.eSeverity.Fatal, CentralLog.eCategory.Hardware, "EvalMessage:" & ex.ToString)

                End Try
            End If
        End If
    End Sub

#Region "Test Code"


    ''' <summary>
    ''' Runs every 20 ms in simulation. It clears the send queue, then steps each channel along
    ''' phases of Test_pos: 0–39 random rise of 0 to 0.9; 40–149 smooth rise from GetM; 150–249
    ''' noise of -0.5 to 0.4; 250–599 smooth fall; from 600 on, random fall of up to 0.4, floored at
    ''' 0.
    ''' </summary>
    Private Sub TestTimerTick() Handles Test_Timer.Tick
        m_ToSend.Clear()
        Try
            Dim c As Integer = 0
            For Each Ch As DMSChannel In m_DmsData.Channels
                Select Case Me.Test_pos
                    Case Is < 40 + c
                        ' On the first tick the dictionary has no key for the channel, so this
                        ' throws; the handler below reseeds through RestSimulation.
                        Test_Dic(Ch) += (Me.Test_Random.Next(0, 10) / 10)
                    Case Is < 150 + c
                        Test_Dic(Ch) += GetM(40, 150, Me.Test_pos)
                    Case Is < (150 + 100)
                        Test_Dic(Ch) += Me.Test_Random.Next(-5, 5) / 10
                        If m_BadOne = Ch.No AndAlso Test_pos <= 220 Then
                            ' The chosen channel moves by 0 to 4.5 per tick one way during steps
                            ' 181–200 and the other way during 201–220, depending on m_BadUp.
                            If Me.Test_pos > 200 Then
                                If m_BadUp Then
                                    Me.Test_Dic(Ch) -= (Me.Test_Random.Next(0, 10) / 2)
                                Else
                                    Me.Test_Dic(Ch) += (Me.Test_Random.Next(0, 10) / 2)
                                End If
                            ElseIf (Me.Test_pos > 180) Then
                                If m_BadUp Then
                                    Me.Test_Dic(Ch) += (Me.Test_Random.Next(0, 10) / 2)
                                Else
                                    Me.Test_Dic(Ch) -= (Me.Test_Random.Next(0, 10) / 2)
                                End If

                            End If
                        End If
                        Me.Test_Dic(Ch) = Math.Max(Me.Test_Dic(Ch), 0)
                    Case Is < (150 + 100 + 350)
                        Test_Dic(Ch) -= GetM(150 + 100, 150 + 100 + 350, Me.Test_pos)
                    Case Else
                        Test_Dic(Ch) -= (Me.Test_Random.Next(0, 5) / 10)
                        Me.Test_Dic(Ch) = Math.Max(Me.Test_Dic(Ch), 0)
                End Select
                Ch.AppendToCurrentValue(Me.Test_Dic(Ch))
            Next
            Me.Test_pos += 1
        Catch ex As Exception
            ' Also covers a changed channel set: RestSimulation assigns every current channel,
            ' which adds the missing keys.
            Test_Dic = New Dictionary(Of DMSChannel, Decimal)
            RestSimulation()
        End Try

        If m_HoldValues Then
            m_HoldValues = False
            m_DmsData.MoveToHistory()
        End If
        ' Ticks count like data lines, so CheckIfResetNeeded eventually sends Off. In simulation
        ' that stops the timer and reseeds, and the follow-up Running or WaitForStart restarts it,
        ' so the curve repeats.
        m_DataCount += 1
        CheckIfResetNeeded()
        RaiseEvent ChangedValues(False)

    End Sub

    ''' <summary>
    ''' Picks the swinging channel and its direction, restarts the phase counter and gives each
    ''' channel a random start value from 0 to 19.
    ''' </summary>
    Sub RestSimulation()
        m_BadOne = Me.Test_Random.Next(0, 2)
        m_BadUp = Me.Test_Random.Next Mod 2 = 0

        For Each Ch As DMSChannel In Me.m_DmsData.Channels

            Me.Test_pos = 0                             '*** Ablauf der Simulation ***
            Me.Test_Dic(Ch) = CDec(Me.Test_Random.Next(0, 20))      '*** Ausgangswert jedes DMS Kanal ***
            Me.Test_Time = DateTime.Now
        Next Ch
        Me.m_DmsData.MoveToHistory()
    End Sub

    ''' <summary>
    ''' Returns 400 times the step of f(x)=x²+x⁸−x¹⁰ between consecutive steps, where x is progress
    ''' through the range. The steps telescope: summed over 40 to 149 with end 150, they total
    ''' 400·(f(109/110)−f(−1/110)), about 399.5.
    ''' </summary>
    Private Function GetM(startvalue As Integer, endvalue As Integer, value As Integer) As Decimal
        Dim d As Integer = endvalue - startvalue
        Dim x1 As Double = (value - startvalue) / d
        Dim x2 = x1 - 1 / d
        Dim y2 = Math.Pow(x2, 2) + Math.Pow(x2, 8) - Math.Pow(x2, 10)
        Dim y1 = Math.Pow(x1, 2) + Math.Pow(x1, 8) - Math.Pow(x1, 10)
        Return (y1 - y2) * 400
    End Function

    ''' <summary>
    ''' Parabola on x from 0 to 4 across the range: -4 at startvalue, 12 at endvalue.
    ''' </summary>
    Private Function GetN(startvalue As Integer, endvalue As Integer, value As Integer) As Decimal
        Dim d As Integer = endvalue - startvalue
        Dim x As Decimal = CDec((value - startvalue) * 4 / d)
        Return x * x - 4
    End Function
#End Region

    ''' <summary>
    ''' External cycle signal. On start it requests Running and opens a fresh record; on stop it
    ''' requests Off. The flag also steers how SystemBeat treats WaitForStart.
    ''' </summary>
    Public Sub ExternCylce(CycleStarted As Boolean)
        m_StartFromNVS = CycleStarted

        If CycleStarted Then
            SendRunMode(eDMSMode.Running)
            m_DataCount = 0
            m_DmsData.MoveToHistory()
        Else
            SendRunMode(eDMSMode.Off)
        End If
    End Sub

    ''' <summary>
    ''' After more than CycleTime·50 data lines, Off is sent and the box is re-armed. With zones off
    ''' it goes to Running, with zones on and no NVS to WaitForStart, and with zones on and NVS
    ''' defined it stays Off for SystemBeat. Example: CycleTime 30 resets on the 1501st line.
    ''' </summary>
    Private Sub CheckIfResetNeeded()
        If m_DataCount > m_DmsData.CycleTime * 50 Then      '/ 16 * 1000 times more then 1500 ms
            SendRunMode(eDMSMode.Off)
            m_DataCount = 0

            If m_ZonesOn Then
                If Not m_NVSDefined Then
                    SendRunMode(eDMSMode.WaitForStart)
                End If
            Else
                SendRunMode(eDMSMode.Running)
            End If
        End If
    End Sub

    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1303")> _
    Public Sub ChangedRunMode(ZonesOn As Boolean, NVSDefined As Boolean)
        m_ZonesOn = ZonesOn
        m_NVSDefined = NVSDefined
        If ZonesOn Then
            If NVSDefined Then
                SendRunMode(eDMSMode.Off)
                'mode running wird über systembeat ausgelöst

            Else
                SendRunMode(eDMSMode.Off)
                SendRunMode(eDMSMode.WaitForStart)
            End If
        Else
            SendRunMode(eDMSMode.Off)
            SendRunMode(eDMSMode.Running)
        End If

        m_DmsData.ZonesOn(ZonesOn)
        m_DmsData.MoveToHistory()
    End Sub

    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1303")> _
    Public Function SetNewIP(newIp As String, newSubnet As String) As Boolean
        m_ChangeIPWorked = False

        Me.m_ToSend.Enqueue("$IHMIP" & DELIMITER_String & PadIPAddr(newIp) & DELIMITER_String & STOP_String)
        Me.m_ToSend.Enqueue("$IHMSUB" & DELIMITER_String & PadIPAddr(newSubnet) & DELIMITER_String & STOP_String)

        For i As Integer = 0 To 1000
            If m_ChangeIPWorked Then
                Return True
            End If

            Thread.Sleep(2)

        Next
        Return False
    End Function


    Public Function PadIPAddr(Txt As String) As String
        Dim bytes As Byte() = System.Net.IPAddress.Parse(Txt).GetAddressBytes()
        Return String.Format("{0:d3}.{1:d3}.{2:d3}.{3:d3}", bytes(0), bytes(1), bytes(2), bytes(3))
    End Function

End Class
