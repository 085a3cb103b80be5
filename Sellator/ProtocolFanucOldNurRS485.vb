Imports System.IO.Ports
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices

''' <summary>
''' RS485 RU ab 2020
''' </summary>
Public Class ProtocolFanucOldNurRS485
    Implements IProtocol
    ''' <summary>
    ''' Semicolon-separated list of allowed settings, handed out split on ";" by
    ''' PossibleSettingStrings.
    ''' </summary>
    Private m_SettingStrings As String
    Private m_DefaultSetting As String
    ''' <summary>
    ''' Upper bound for the device address byte that MainProcess accepts. Frames addressed to 0 or
    ''' to anything above this count are skipped while scanning.
    ''' </summary>
    Private m_DeviceZoneCount As Integer
    Private m_DeviceID As Integer
    ''' <summary>
    ''' The interface type chooses the transport in Init, MainProcess and Close. itTCP means a UDP
    ''' socket; every other value means the serial port.
    ''' </summary>
    Private m_ProtocolTyp As Protocols.eProtocolTyp
    Private m_InterfaceTyp As Protocols.eInterfaceTyp

    ''' <summary>
    ''' The numeric value of each member is written as the exception code byte of an error reply,
    ''' right after the function code with 128 added.
    ''' </summary>
    Private Enum eFanucError
        errNone = 0
        errIllegalFunction = 1
        errIllegalParameter = 2
        errIllegalParameterValue = 3
        errInternalError = 4
    End Enum

    ''' <summary>
    ''' Only stores configuration. No port or socket is opened until Init is called.
    ''' </summary>
    Friend Sub New(Typ As Protocols.eProtocolTyp, InterfaceTyp As Protocols.eInterfaceTyp, SettingStrings As String, DefaultSetting As String)
        m_ProtocolTyp = Typ
        m_InterfaceTyp = InterfaceTyp
        m_SettingStrings = SettingStrings
        m_DefaultSetting = DefaultSetting
    End Sub

    Private Const ConstNAME As String = "FANUC Modb."

    ''' <summary>
    ''' Appends the transport to the fixed name, for example "FANUC Modb. (RS485)". An interface
    ''' value not listed leaves the bare name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim ReturnString As String
        ReturnString = ConstNAME
        Select Case m_InterfaceTyp
            Case Protocols.eInterfaceTyp.itRS232
                ReturnString = ReturnString & " (RS232)"
            Case Protocols.eInterfaceTyp.itRS485
                ReturnString = ReturnString & " (RS485)"
            Case Protocols.eInterfaceTyp.itTTY
                ReturnString = ReturnString & " (TTY)"
            Case Protocols.eInterfaceTyp.itTCP
                ReturnString = ReturnString & " (TCP)"
        End Select
        Return ReturnString
    End Function

    Public Event LogDebugEntry As IProtocol.LogDebugEntryEventHandler Implements IProtocol.LogDebugEntry
    Public Enum eApplicationType
        atDevice = 0
        atGUI = 1
    End Enum


    ''' <summary>
    ''' Backed by the shared clsMain.ApplicationType rather than an instance field, so every
    ''' protocol object sees the same value. Init overwrites it with Device.
    ''' </summary>
    Public Property ApplicationTyp As IProtocol.eApplicationType Implements IProtocol.ApplicationTyp
        Get
            Return clsMain.ApplicationType
        End Get
        Set(value As IProtocol.eApplicationType)
            clsMain.ApplicationType = value
        End Set
    End Property

    Public ReadOnly Property DefaultSettingString As String Implements IProtocol.DefaultSettingString
        Get
            Return m_DefaultSetting
        End Get
    End Property

    ''' <summary>
    ''' Computes the Modbus RTU CRC-16 over the first ByteCount bytes: start value FFFF, reflected
    ''' polynomial A001, one shift per bit. The result is {high, low}, and callers put index 1 on
    ''' the wire first, so the low byte precedes the high byte as Modbus requires.
    ''' </summary>
    Private Overloads Function CalculateCRC16(Data() As Byte, ByteCount As Integer) As Byte()
        Dim CRCCODE As Long
        Dim i, CRCMuster As Integer
        CRCCODE = 65535
        For i = 0 To ByteCount - 1
            CRCCODE = CRCCODE Xor Data(i)
            For CRCMuster = 0 To 7
                If CRCCODE And &H1 Then
                    ' Shifts right by one bit. Clearing bit 0 before dividing by 2 makes the
                    ' division exact, and the mask keeps the value within 15 bits before the
                    ' polynomial is applied.
                    CRCCODE = ((CRCCODE And &HFFFE) / 2) And &H7FFF
                    CRCCODE = CRCCODE Xor &HA001
                Else
                    CRCCODE = ((CRCCODE And &HFFFE) / 2) And &H7FFF
                End If
            Next
        Next
        ' Splits the 16-bit CRC into two bytes. For example, 0x1234 becomes {0x12, 0x34}.
        Return New Byte() {Int(CRCCODE / 256), (CRCCODE Mod 256)}
    End Function

    ''' <summary>
    ''' For itTCP, SettingString is the UDP port number. Otherwise it is
    ''' "baud,databits,parity,stopbits", for example "9600,8,E,1". Any exception, including a
    ''' malformed setting or a port in use, is logged and returns False. Earlier sockets, threads
    ''' and ports are closed first so Init can be called again.
    ''' </summary>
    Public Function Init(DeviceID As Integer, DeviceZoneCount As Integer, Port As String, SettingString As String, FirstZoneNo As Integer) As Boolean Implements IProtocol.Init
        m_DeviceZoneCount = DeviceZoneCount
        m_DeviceID = DeviceID
        clsMain.ApplicationType = IProtocol.eApplicationType.Device

        Try
            If m_InterfaceTyp = Protocols.eInterfaceTyp.itTCP Then
                Try
                    ' Releases the previously bound UDP port before rebinding. Binding the same
                    ' local port twice would throw.
                    If m_UDPServer IsNot Nothing Then
                        m_UDPServer.Close()
                        m_UDPServer = Nothing
                    End If
                Catch ex As Exception

                End Try

                Try
                    If m_UPPServerThread IsNot Nothing Then
                        m_UPPServerThread.Abort()
                        m_UPPServerThread = Nothing
                    End If
                Catch ex As Exception

                End Try

                ' Implicit string-to-integer conversion. A non-numeric setting throws here and
                ' ends up in the outer Catch, which returns False.
                m_UDPPort = SettingString
                ' Binds an IPv4 UDP socket on the local port. m_UDPPort is also used as the
                ' destination port for replies.
                m_UDPServer = New UdpClient(m_UDPPort, AddressFamily.InterNetwork)
                ' The receive loop blocks in Receive, so it runs on its own thread rather than the
                ' caller's.
                m_UPPServerThread = New Thread(AddressOf UDPServerWorker)
                m_UPPServerThread.Start()
                RaiseEvent LogEntry("Init UDP port successfull")
                Return True

            Else 'RS485
                ' Closes a port left open by an earlier Init so the same port name can be opened
                ' again.
                If m_IO IsNot Nothing AndAlso m_IO.IsOpen Then m_IO.Close()
                m_IO = New SerialPort(Port.ToString)
                With m_IO
                    ' For "19200,8,N,1" this gives 19200 baud, 8 data bits, no parity and one stop
                    ' bit. A parity text not listed below leaves the SerialPort default in place.
                    .BaudRate = CInt(SettingString.Split(",")(0))
                    .DataBits = CInt(SettingString.Split(",")(1))
                    Select Case SettingString.Split(",")(2).ToUpper
                        Case "E", "EVEN" 'even
                            .Parity = Parity.Even
                        Case "O", "ODD" 'odd
                            .Parity = Parity.Odd
                        Case "N", "NONE" 'none
                            .Parity = Parity.None
                    End Select
                    ' The integer maps onto the StopBits enum, so 1 gives One and 2 gives Two.
                    .StopBits = CInt(SettingString.Split(",")(3))
                    .ReadBufferSize = 1024
                    .Handshake = Handshake.None

                    ' A threshold of 1 makes DataReceived fire as soon as any byte is available.
                    ' This lets frames be assembled from the smallest chunks.
                    If clsMain.isLinux = False Then .ReceivedBytesThreshold = 1

                    .Open()
                    'one reader a platform: the read callback on Linux, the DataReceived event elsewhere
                    If clsMain.isLinux Then .BaseStream.BeginRead(m_CallbackBuffer, 0, 500, New AsyncCallback(AddressOf Callback), New Object())

                End With
                ' Success is reported through LogEntry and the result. Failures are only logged in
                ' the Catch below.
                RaiseEvent LogEntry("Init port COM" & Port.ToString & " successfull")
                Return True
            End If
        Catch ex As Exception
            RaiseEvent LogEntry("Error init COM or UDP port: " & ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Completes one asynchronous serial read, appends the bytes to m_Buffer, answers any complete
    ''' frames, then starts the next read. If the read did not run to completion, or anything
    ''' throws, it returns without starting another read, so reading stops until the next Init.
    ''' </summary>
    Private Sub Callback(ByVal ar As IAsyncResult)
        Try
            If (CType(ar, Task).Status <> TaskStatus.RanToCompletion) Then
                Exit Sub
            End If
            Dim bytesRead As Integer = m_IO.BaseStream.EndRead(ar)

            ' Same lock as m_IO_DataReceived, so appending and consuming m_Buffer never overlap
            ' between these two paths.
            SyncLock m_BufferLock
                If (bytesRead > 0) Then
                    If m_Buffer Is Nothing Then
                        ' The first chunk becomes the buffer; later chunks are appended behind
                        ' what is still unprocessed.
                        ReDim m_Buffer(bytesRead - 1)
                        Array.Copy(m_CallbackBuffer, m_Buffer, bytesRead)
                    Else
                        With m_Buffer
                            Dim NewBuffer As Byte()
                            NewBuffer = m_Buffer
                            ' Grows the array while keeping its contents. For example, 3 buffered
                            ' bytes plus a 5-byte read give length 8, and the copy starts at index
                            ' 3.
                            ReDim Preserve NewBuffer(.Length - 1 + bytesRead)
                            m_Buffer = NewBuffer
                            Array.Copy(m_CallbackBuffer, 0, m_Buffer, m_Buffer.Length - bytesRead, bytesRead)
                        End With
                    End If
                End If

                ' Runs inside the lock so the buffer cannot grow while MainProcess removes frames
                ' from its head.
                MainProcess()
            End SyncLock
            ' Re-arms the next read. Without this, data would stop arriving after the first chunk.
            m_IO.BaseStream.BeginRead(m_CallbackBuffer, 0, 500, New AsyncCallback(AddressOf Callback), New Object())
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Blocks on Receive in an endless loop. Each datagram is appended to m_Buffer and parsed by
    ''' MainProcess, which replies to the sender's address. Closing the socket in Close or Init
    ''' makes Receive throw, which ends the loop through the Catch.
    ''' </summary>
    Private Sub UDPServerWorker()
        Dim UDPDaten() As Byte
        ' Placeholder that Receive overwrites with the sender's endpoint.
        Dim UDP_ConnectionInfo As New IPEndPoint(IPAddress.Any, 0)
        Try
            Do While True
                UDPDaten = m_UDPServer.Receive(UDP_ConnectionInfo)
                ' Remembers the last sender, because MainProcess sends its reply to this address
                ' on m_UDPPort.
                m_UDP_SGM_IPAddress = UDP_ConnectionInfo.Address.ToString
                If m_Buffer Is Nothing Then
                    ReDim m_Buffer(0 To UDPDaten.Length - 1)
                    UDPDaten.CopyTo(m_Buffer, 0)
                Else
                    Dim LastLen As Integer = m_Buffer.Length
                    With m_Buffer
                        Dim NewBuffer As Byte()
                        NewBuffer = m_Buffer
                        ' Same append scheme as the serial paths: LastLen marks where the new
                        ' datagram is copied.
                        ReDim Preserve NewBuffer(0 To m_Buffer.Length - 1 + UDPDaten.Length)
                        m_Buffer = NewBuffer
                        Array.Copy(UDPDaten, 0, m_Buffer, LastLen, UDPDaten.Length)
                    End With
                End If
                MainProcess()
            Loop

        Catch ex As Exception
            ' Also reached on a normal shutdown, since closing the client interrupts the blocking
            ' Receive.
            RaiseEvent LogEntry("Error " & ex.ToString & " in UDPServerWorker")
            Try
                m_UDPServer.Close()
                m_UPPServerThread.Abort()
            Catch
            End Try
        End Try
    End Sub

    Public ReadOnly Property Name As String Implements IProtocol.Name
        Get
            Return ConstNAME
        End Get
    End Property

    ''' <summary>
    ''' Splits the stored list on ";" each time it is read.
    ''' </summary>
    Public ReadOnly Property PossibleSettingStrings As String() Implements IProtocol.PossibleSettingStrings
        Get
            Return m_SettingStrings.Split(";")
        End Get
    End Property

    ''' <summary>
    ''' Unprocessed received bytes across calls, so a frame split over several reads or datagrams is
    ''' reassembled. Nothing means empty. MainProcess sets it to Nothing when a frame ends exactly
    ''' at the buffer end.
    ''' </summary>
    Private m_Buffer() As Byte
    'the serial read callback (Linux) or the DataReceived event fills m_Buffer and answers from it
    Private m_BufferLock As New Object
    ''' <summary>
    ''' 1000 bytes long, while each BeginRead asks for at most 500.
    ''' </summary>
    Private m_CallbackBuffer(0 To (1000 - 1)) As Byte

    ''' <summary>
    ''' Repeatedly finds the first complete frame in m_Buffer: valid device address, function 3, 6,
    ''' 8 or 16, and matching CRC. It removes that frame and everything before it, turns the frame
    ''' into a DeviceRequest for the ParameterRequest handler, then sends a normal or exception
    ''' reply. It loops until the buffer is empty or holds no complete frame. Callers invoke it
    ''' right after appending, so m_Buffer is not Nothing on entry.
    ''' </summary>
    Private Sub MainProcess()
        Dim DeviceNo As Integer
        Dim FunctionCode As Integer
        Dim Error_ As eFanucError
        Dim FanucValue As Double
        Dim FanucValue_long As Int32
        Dim AddressRead As Integer
        Dim ActualMessageBytes() As Byte = Nothing
        Dim StartBytePosition As Integer = 0
        Dim EndBytePosition As Integer = 0
        Dim PendingStartPosition As Integer = 0
        Dim Nachrichtvollständig As Boolean = False
        Dim Request As DeviceRequest

        Try
            While Nachrichtvollständig = False
                StartBytePosition = -1
                EndBytePosition = -1
                ' By default the last 7 bytes are kept, since a shorter tail could still be the
                ' start of an 8-byte frame. For a 20-byte buffer without a frame, bytes 0 to 12
                ' are dropped and 13 to 19 kept.
                PendingStartPosition = Math.Max(0, m_Buffer.Length - 7)

                ' 8 bytes is the shortest frame: address, function, two address bytes, two value
                ' or count bytes, and two CRC bytes.
                If m_Buffer.Length >= 8 Then
                    'Message is at least 8 bytes length
                    For i = 0 To m_Buffer.Length - 8
                        ' Only addresses 1 to m_DeviceZoneCount are accepted as a frame start.
                        ' Other bytes are treated as noise and the scan moves on by one byte.
                        If m_Buffer(i) >= 1 And m_Buffer(i) <= m_DeviceZoneCount Then
                            'device address ok (valid)

                            Select Case m_Buffer(i + 1) 'function code
                                ' Functions 3, 6 and 8 have a fixed 8-byte layout. The loop bound
                                ' i <= Length - 8 guarantees that all 8 bytes exist.
                                Case 3, 6, 8 'Pruefung, ob das Telegramm das richtige Format aufweist.
                                    ReDim ActualMessageBytes(0 To 7)
                                    For j = 0 To 7
                                        ActualMessageBytes(j) = m_Buffer(i + j)
                                    Next
                                    ' The CRC covers the first 6 bytes. Byte 6 must equal the low
                                    ' CRC byte and byte 7 the high byte.
                                    Dim ActualCRC_16() As Byte = Me.CalculateCRC16(ActualMessageBytes, 6)
                                    If ActualMessageBytes(ActualMessageBytes.Length - 2) = ActualCRC_16(1) And ActualMessageBytes(ActualMessageBytes.Length - 1) = ActualCRC_16(0) Then
                                        'message is ok
                                        StartBytePosition = i
                                        EndBytePosition = StartBytePosition + 7
                                        Exit For
                                    Else
                                        StartBytePosition = -1
                                        EndBytePosition = -1
                                        'CRC mismatch
                                    End If

                                Case 16
                                    ' Bytes 4-5 hold the register count. Byte 6 is the data byte
                                    ' count, data starts at byte 7, and 2 CRC bytes follow, so the
                                    ' length is 9 + 2 × count. Two registers give 13 bytes.
                                    Dim ActualLength As Integer = m_Buffer(i + 4) * 256 + m_Buffer(i + 5)
                                    Dim ExpectedMessageLength As Integer = 9 + ActualLength * 2

                                    ' The whole frame must already be buffered. Otherwise the
                                    ' frame start is kept as pending and the scan continues.
                                    If i + ExpectedMessageLength <= m_Buffer.Length Then
                                        '  ActualMessage available

                                        ReDim ActualMessageBytes(0 To ExpectedMessageLength - 1)
                                        For j = 0 To ExpectedMessageLength - 1
                                            ActualMessageBytes(j) = m_Buffer(i + j)
                                        Next
                                        Dim ActualCRC_16() As Byte = Me.CalculateCRC16(ActualMessageBytes, ExpectedMessageLength - 2)
                                        If ActualMessageBytes(ActualMessageBytes.Length - 2) = ActualCRC_16(1) And ActualMessageBytes(ActualMessageBytes.Length - 1) = ActualCRC_16(0) Then
                                            'message is ok
                                            StartBytePosition = i
                                            EndBytePosition = StartBytePosition + ActualMessageBytes.Length - 1
                                            Exit For
                                        Else
                                            StartBytePosition = -1
                                            EndBytePosition = -1
                                            'CRC mismatch
                                        End If

                                    Else
                                        'ActualMessage not yet complete
                                        StartBytePosition = -1
                                        EndBytePosition = -1
                                        ' Keeps the earliest incomplete function-16 start so the
                                        ' trim below does not cut into a frame still arriving.
                                        If i < PendingStartPosition Then PendingStartPosition = i
                                    End If
                                Case Else

                            End Select
                        End If
                    Next
                End If

                ' No complete frame was found. The bytes before PendingStartPosition are
                ' discarded, and the method waits for more data.
                If StartBytePosition = -1 Then
                    'end if no valid message has been found in Buffer
                    If PendingStartPosition > 0 Then
                        'drop leading bytes that cannot begin a message
                        Dim RemainingBuffer(0 To m_Buffer.Length - PendingStartPosition - 1) As Byte
                        Array.Copy(m_Buffer, PendingStartPosition, RemainingBuffer, 0, RemainingBuffer.Length)
                        m_Buffer = RemainingBuffer
                    End If
                    Exit Sub
                End If
                'delete message from Buffer before it is answered, so a failing answer does not keep it at the head
                If m_Buffer.Length = EndBytePosition + 1 Then
                    ' The frame filled the buffer to its end, so nothing remains.
                    m_Buffer = Nothing
                Else
                    Dim NeuePufferLänge As Integer
                    'Neues Array für Buffer
                    NeuePufferLänge = m_Buffer.Length - EndBytePosition - 2 + 1
                    ' New length is Length - EndBytePosition - 1, which is the bytes after the
                    ' frame; any noise before the frame is dropped as well. For a 12-byte buffer
                    ' with a frame at 2 to 9, the new buffer holds bytes 10 and 11.
                    Dim NewBuffer(0 To NeuePufferLänge - 1) As Byte
                    Array.Copy(m_Buffer, EndBytePosition + 1, NewBuffer, 0, m_Buffer.Length - EndBytePosition - 1)
                    m_Buffer = NewBuffer
                End If
                'verarbeite aktuelle Nachricht
                DeviceNo = ActualMessageBytes(0)
                FunctionCode = ActualMessageBytes(1)

                Error_ = eFanucError.errNone

                ' Bytes 2-3 form the big-endian register address. Bytes 4-5 are the written value
                ' for function 6 and the register count for functions 3 and 16.
                AddressRead = ActualMessageBytes(2) * 256 + ActualMessageBytes(3) 'read/write ModbusAddress
                ' Written values arrive in tenths. Bytes 0x01 0x2C give 300, which becomes 30.0.
                FanucValue = ActualMessageBytes(4) * 256 + ActualMessageBytes(5) 'read/write FanucValue
                If FanucValue <> 0 Then FanucValue /= 10
                ' The unscaled integer is used as the register count for functions 3 and 16.
                FanucValue_long = ActualMessageBytes(4) * 256 + ActualMessageBytes(5) 'read/write FanucValue as integer

                Request = Nothing
                Dim RequestValueBytes() As Byte = Nothing
                Select Case FunctionCode
                    Case 6 'single write
                        Request = New DeviceRequest(Me)
                        Select Case AddressRead
                            ' Only these five parameter addresses may be written with function 6.
                            ' Any other address produces exception code 2.
                            Case ZoneRequest.eParameterTyp.ptElotechSoftwareVersion, ZoneRequest.eParameterTyp.ptElotechSensor, ZoneRequest.eParameterTyp.ptFanucLimitValueHigh,
                                ZoneRequest.eParameterTyp.ptFanucTempUnit, ZoneRequest.eParameterTyp.ptFanucAdaption
                                ' Bytes 255 236 are 0xFFEC, which is −20 as a signed 16-bit value
                                ' and −2 after scaling by 10. This is the only negative pattern
                                ' decoded; other values above 32767 are read as large positive
                                ' numbers.
                                If ActualMessageBytes(4) = 255 And ActualMessageBytes(5) = 236 Then
                                    FanucValue = -2
                                End If

                                ' Queues a permanent write; the event handler carries it out.
                                Request.AddZoneRequest(DeviceNo, AddressRead, ZoneRequest.eRequestTyp.rtWriteParameterPermanent, FanucValue)
                            Case Else 'Value not allowed
                                Error_ = eFanucError.errIllegalParameter
                        End Select

                    Case 16 'multiple write
                        Request = New DeviceRequest(Me)
                        Dim Count As Integer = 0
                        ' One zone request per register, starting at the frame's address. The
                        ' value for the n-th register sits at byte 7 + 2(n−1). For address 10 and
                        ' count 2, the values are in bytes 7-8 and 9-10.
                        For i = AddressRead To AddressRead + FanucValue_long - 1
                            Count += 1
                            Dim actualMessageByteValuePos As Integer = 7 + (Count - 1) * 2
                            If ActualMessageBytes(actualMessageByteValuePos) = 255 And ActualMessageBytes(actualMessageByteValuePos + 1) = 236 Then
                                '255 236 entspricht negativer Wert -20 / 16.25,15.85
                                FanucValue = -2
                            Else
                                FanucValue = ActualMessageBytes(actualMessageByteValuePos) * 256 + ActualMessageBytes(actualMessageByteValuePos + 1)
                                If FanucValue <> 0 Then FanucValue /= 10
                            End If
                            Select Case i
                                Case ZoneRequest.eParameterTyp.ptElotechSoftwareVersion, ZoneRequest.eParameterTyp.ptElotechSensor, ZoneRequest.eParameterTyp.ptFanucLimitValueHigh,
                                ZoneRequest.eParameterTyp.ptFanucTempUnit, ZoneRequest.eParameterTyp.ptFanucAdaption
                                    Request.AddZoneRequest(DeviceNo, i, ZoneRequest.eRequestTyp.rtWriteParameterPermanent, FanucValue)
                                Case Else
                                    ' One disallowed address makes the whole reply an exception.
                                    ' The loop still queues the remaining registers.
                                    Error_ = eFanucError.errIllegalParameter
                            End Select
                        Next

                    Case 3 'multiple read
                        Request = New DeviceRequest(Me)

                        ' Checks each requested register against the readable parameter set and
                        ' queues a send request for each allowed one. Any other register yields
                        ' exception code 2.
                        For i = AddressRead To AddressRead + FanucValue_long - 1
                            Select Case i
                                Case ZoneRequest.eParameterTyp.ptFanucActualValue To ZoneRequest.eParameterTyp.ptFanucAdaption, ZoneRequest.eParameterTyp.ptElotechSensor,
                                    ZoneRequest.eParameterTyp.ptElotechClampsTemp, ZoneRequest.eParameterTyp.ptFanucTempUnit, ZoneRequest.eParameterTyp.ptElotechSoftwareVersion 'Geschwindigkeit
                                    Request.AddZoneRequest(DeviceNo, i, ZoneRequest.eRequestTyp.rtSendParameter, 0)
                                Case Else
                                    Error_ = eFanucError.errIllegalParameter
                            End Select
                        Next
                    ' The diagnostic function skips the event and is answered with an unchanged
                    ' echo below.
                    Case 8 'diagnose
                        'Null-Message retour geben

                    Case Else
                        Error_ = eFanucError.errIllegalFunction
                End Select

                ' The handler runs synchronously on the receiving thread. If it leaves any zone
                ' request with a result other than rrOK, the whole reply becomes exception code 3.
                If Error_ = eFanucError.errNone And FunctionCode <> 8 Then
                    'Fire Event to prepare the zone requests

                    RaiseEvent ParameterRequest(Request)

                    For Each ActualZoneRequest In Request.ZoneRequests
                        If ActualZoneRequest.RequestResult <> ZoneRequest.eRequestResult.rrOK Then
                            Error_ = eFanucError.errIllegalParameterValue
                            Exit For
                        End If
                    Next
                End If

                If Error_ = eFanucError.errNone Then
                    Select Case FunctionCode
                        Case 3
                            ' The read reply is address, function, byte count, 2 bytes per
                            ' register, and 2 CRC bytes. Three registers give 11 bytes with byte
                            ' count 6.
                            ReDim RequestValueBytes(5 + FanucValue_long * 2 - 1)

                            RequestValueBytes(0) = DeviceNo
                            RequestValueBytes(1) = FunctionCode
                            RequestValueBytes(2) = FanucValue_long * 2

                            ' Zone requests are in register order, so index i fills output slot 3
                            ' + 2i.
                            For i = 0 To Request.ZoneRequests.Count - 1
                                Select Case Request.ZoneRequests(i).ParameterTyp
                                    ' These three parameters are sent unscaled. All others are
                                    ' sent in tenths.
                                    Case ZoneRequest.eParameterTyp.ptElotechClampsTemp, ZoneRequest.eParameterTyp.ptElotechSoftwareVersion, ZoneRequest.eParameterTyp.ptElotechSensor
                                        RequestValueBytes(3 + i * 2) = Int((Request.ZoneRequests(i).Value * 1) / 256) 'wenn Parameter=1/256 stimmt mit 255/E0 Wert überein
                                        RequestValueBytes(3 + i * 2 + 1) = ((Request.ZoneRequests(i).Value * 1) Mod 256)
                                    Case Else
                                        ' Encodes −2 as 255 236, mirroring the decoding of writes.
                                        If Request.ZoneRequests(i).Value = -2 Then
                                            RequestValueBytes(3 + i * 2) = 255
                                            RequestValueBytes(3 + i * 2 + 1) = 236
                                        Else
                                            ' For example, 23.5 becomes 235, sent as 0x00 0xEB.
                                            RequestValueBytes(3 + i * 2) = Int((Request.ZoneRequests(i).Value * 10) / 256)
                                            RequestValueBytes(3 + i * 2 + 1) = ((Request.ZoneRequests(i).Value * 10) Mod 256)
                                        End If
                                End Select

                            Next


                        ' Functions 6 and 8 answer with the request itself. The CRC recomputed
                        ' below reproduces the same last two bytes.
                        Case 6, 8
                            ReDim RequestValueBytes(0 To ActualMessageBytes.Length - 1)
                            Array.Copy(ActualMessageBytes, 0, RequestValueBytes, 0, ActualMessageBytes.Length)


                        Case 16
                            ' The multiple-write reply is address, function, start address and
                            ' register count taken from the request, followed by a fresh CRC.
                            ReDim RequestValueBytes(0 To 7)
                            Array.Copy(ActualMessageBytes, 0, RequestValueBytes, 0, 6)
                    End Select

                Else
                    'Error_ message
                    ReDim RequestValueBytes(0 To 4)
                    ' The exception reply is 5 bytes. For example, an illegal parameter on
                    ' function 3 gives address, 0x83, 0x02 and the CRC.
                    RequestValueBytes(0) = DeviceNo
                    RequestValueBytes(1) = FunctionCode + 128
                    RequestValueBytes(2) = Error_

                End If

                ' The CRC covers everything except its own two slots; the low byte goes into the
                ' second-to-last position.
                Dim ReturnCRC_16() As Byte = Me.CalculateCRC16(RequestValueBytes, RequestValueBytes.Length - 2)
                RequestValueBytes(RequestValueBytes.Length - 1) = ReturnCRC_16(0)
                RequestValueBytes(RequestValueBytes.Length - 2) = ReturnCRC_16(1)

                ' Serial path. On RS485, RTS is raised to switch the line driver to transmit
                ' before writing.
                If m_InterfaceTyp <> Protocols.eInterfaceTyp.itTCP Then
                    If m_InterfaceTyp = Protocols.eInterfaceTyp.itRS485 Then
                        m_IO.RtsEnable = True
                    End If
                    m_IO.Write(RequestValueBytes, 0, RequestValueBytes.Length)
                    If m_InterfaceTyp = Protocols.eInterfaceTyp.itRS485 Then
                        'Write only hands the bytes to the driver: keep the direction until they have left at up to 11 bits each
                        Thread.Sleep(CInt(Math.Ceiling(RequestValueBytes.Length * 11 * 1000 / m_IO.BaudRate)))
                        m_IO.RtsEnable = False
                    End If
                Else
                    'Send UDP    
                    m_UDPServer.Send(RequestValueBytes, RequestValueBytes.Length, m_UDP_SGM_IPAddress, m_UDPPort)
                End If


                ' Continues while bytes remain, so several frames from one read are each answered.
                ' A trailing partial frame leads to the trim branch and exit.
                Nachrichtvollständig = (m_Buffer Is Nothing)

            End While

        Catch ex As Exception
            ' Any exception ends this call. The frame being handled was already removed, and the
            ' remaining bytes stay for the next call.
            RaiseEvent LogEntry("Main Process: " & ex.ToString)
        End Try
    End Sub

    Public ReadOnly Property ProtocolTyp As Protocols.eProtocolTyp Implements IProtocol.ProtocolTyp
        Get
            Return m_ProtocolTyp
        End Get
    End Property

    Public ReadOnly Property InterfaceTyp As Protocols.eInterfaceTyp Implements IProtocol.InterfaceTyp
        Get
            Return m_InterfaceTyp
        End Get
    End Property

    ''' <summary>
    ''' On serial, pending input and output are discarded before closing. On UDP, closing the client
    ''' makes the worker's Receive throw, and the thread is aborted; errors from either step are
    ''' ignored.
    ''' </summary>
    Public Sub Close() Implements IProtocol.Close
        If m_InterfaceTyp <> Protocols.eInterfaceTyp.itTCP Then
            If m_IO IsNot Nothing AndAlso m_IO.IsOpen = True Then
                m_IO.DiscardInBuffer()
                m_IO.DiscardOutBuffer()
                m_IO.Close()
            End If
        Else
            Try
                m_UDPServer.Close()
            Catch ex As Exception

            End Try
            Try
                m_UPPServerThread.Abort()
            Catch ex As Exception

            End Try
        End If
    End Sub


    ''' <summary>
    ''' WithEvents lets the DataReceived handler attach to every SerialPort instance assigned in
    ''' Init.
    ''' </summary>
    Private WithEvents m_IO As SerialPort
    Private m_UDPServer As UdpClient
    Private m_UPPServerThread As Thread
    Private m_UDPPort As Integer
    ''' <summary>
    ''' Address of the last UDP sender; replies go there.
    ''' </summary>
    Private m_UDP_SGM_IPAddress As String

    ''' <summary>
    ''' Reads all currently available bytes into m_Buffer, then answers complete frames. It shares
    ''' m_BufferLock with Callback.
    ''' </summary>
    Private Sub m_IO_DataReceived(sender As Object, e As IO.Ports.SerialDataReceivedEventArgs) Handles m_IO.DataReceived
        'lock incoming buffer
        SyncLock m_BufferLock
            With m_IO
                ' Snapshot of the available bytes. Bytes arriving later raise another event.
                Dim BytesToRead As Integer = .BytesToRead
                If BytesToRead > 0 Then
                    If m_Buffer Is Nothing Then
                        ReDim m_Buffer(0 To BytesToRead - 1)
                        .Read(m_Buffer, 0, BytesToRead)
                    Else
                        Dim NewBuffer As Byte()
                        Dim LastLen As Integer = m_Buffer.Length
                        NewBuffer = m_Buffer
                        ReDim Preserve NewBuffer(0 To m_Buffer.Length - 1 + BytesToRead)
                        m_Buffer = NewBuffer
                        .Read(m_Buffer, LastLen, BytesToRead)
                    End If
                End If
            End With

            MainProcess()
        End SyncLock
    End Sub

    Public Event LogMoxaConnection As IProtocol.LogMoxaConnectionEventHandler Implements IProtocol.LogMoxaConnection
    Public Event DebugInfo As IProtocol.DebugInfoEventHandler Implements IProtocol.DebugInfo
    Public Event LogEntry As IProtocol.LogEntryEventHandler Implements IProtocol.LogEntry
    Private Event DataDiscarded As IProtocol.DataErrorEventHandler Implements IProtocol.DataError
    Public Event DataSend As IProtocol.DataSendEventHandler Implements IProtocol.DataSend
    Public Event DataReceived As IProtocol.DataReceivedEventHandler Implements IProtocol.DataReceived
    ''' <summary>
    ''' Raised synchronously from MainProcess. Handlers must set each zone request's result and, for
    ''' reads, its Value before returning.
    ''' </summary>
    Private Event ParameterRequest As IProtocol.RequestFromDeviceEventHandler Implements IProtocol.RequestFromDevice
End Class
