Imports System.Net.Sockets
Imports System.IO
Imports System.Threading

Public Class ToolClient
    ''' <summary>
    ''' Command codes written as the first four bytes of every frame, in both directions; the
    ''' numeric values are the wire format and have to match the server's.
    ''' </summary>
    Enum NetworkCommand
        Unknown = 0
        Init = 1 'Init Command senden (Server bekommt .id file)
        InitResponse = 2 'Servers antwortet mit Antwortcode über input Stream
        Command = 10 'Command string

        CommandResponse = 11

        FileListRequest = 20
        FileListResonse = 21
        FileAnnouncement = 22 'Filename;length;md5
        FileSend = 23 'Data
        FileRecievedConfirmation = 24 'Length;md5;encrypted
        FileRequest = 25 'filename to return from toolserver
        FileResponse = 26 'Data from toolserver for FileRequest
    End Enum
    ''' <summary>
    ''' Result of the current upload; Undefined means no confirmation was read, and SendToolToServer
    ''' uses that to decide whether to try again.
    ''' </summary>
    Private m_SendToServerResult As eSendToServerResult
    ''' <summary>
    ''' Values match the status byte the server sends in FileRecievedConfirmation; _SendToolToServer
    ''' casts that byte straight to this enum.
    ''' </summary>
    Public Enum eSendToServerResult
        Undefined = -1
        Success = 0
        FailedCommonError = 1
        FailedRFID = 2
    End Enum
    ''' <summary>
    ''' Every network operation overwrites this with the address found by UDP discovery, so a value
    ''' set through ServerIp only lasts until the next call.
    ''' </summary>
    Private m_ServerIP As String = "127.0.0.1" 'the address of the server 
    Private m_Port As Integer = 2600 'The port to communicate with the server, 

    ''' <summary>
    ''' Filled by the list worker; reset to Nothing before each request, so a failed or unfinished
    ''' request returns Nothing.
    ''' </summary>
    Private m_retValue As String()
    ''' <summary>
    ''' Raised with a wait time in milliseconds by each calling method after it starts its worker,
    ''' and with 0 by the worker when it ends; callers read the shared result fields as soon as
    ''' their RaiseEvent returns.
    ''' </summary>
    Public Event ToolClientEvent(WaitTimeInMS As Integer)
    ''' <summary>
    ''' Inputs passed to the worker thread through fields, so only one operation should run at a
    ''' time.
    ''' </summary>
    Private m_param1 As String
    Private m_param2 As String
    ''' <summary>
    ''' Success flag written by the workers and read by the callers after the event returns.
    ''' </summary>
    Private m_worked As Boolean

    Property ServerIp As String
        Get
            Return m_ServerIP
        End Get
        Set(value As String)
            m_ServerIP = value
        End Set
    End Property

    ''' <summary>
    ''' Frame layout: bytes 0-3 are the command code, bytes 4-7 the payload length, then the ASCII
    ''' payload; on a little-endian machine FileListRequest with "AB" gives 20,0,0,0,2,0,0,0,65,66.
    ''' </summary>
    Public Shared Function GetCommandBytes(cmd As NetworkCommand, payload As String) As Byte()
        Dim payloadBytes = System.Text.Encoding.ASCII.GetBytes(payload)
        ' Upper bound 7 + length gives 8 header bytes plus the payload; an empty payload yields a
        ' header with length 0.
        Dim output = New Byte(7 + payloadBytes.Length) {}
        payloadBytes.CopyTo(output, 8)
        BitConverter.GetBytes(CInt(cmd)).CopyTo(output, 0)
        BitConverter.GetBytes((payloadBytes.Length)).CopyTo(output, 4)

        Return output
    End Function

    ''' <summary>
    ''' Header only; the caller writes the payload afterwards, as both upload workers do after
    ''' FileSend.
    ''' </summary>
    Public Shared Function GetCommandBytes(cmd As NetworkCommand, size As Integer) As Byte()
        Dim output = New Byte(7) {}
        BitConverter.GetBytes(CInt(cmd)).CopyTo(output, 0)
        BitConverter.GetBytes(size).CopyTo(output, 4)

        Return output
    End Function

    ''' <summary>
    ''' Same layout as the string overload, with the whole file as payload; CInt throws for files
    ''' longer than Integer.MaxValue bytes.
    ''' </summary>
    Public Shared Function GetFileBytes(cmd As NetworkCommand, ByRef file As String) As Byte()
        Dim f As FileInfo = New FileInfo(file)
        Dim reader = f.OpenRead()

        Dim data = New Byte(CInt(reader.Length) - 1) {}
        reader.Read(data, 0, CInt(reader.Length))

        Dim output = New Byte(data.Length + 7) {}
        data.CopyTo(output, 8)

        BitConverter.GetBytes(CInt(cmd)).CopyTo(output, 0)
        BitConverter.GetBytes(data.Length).CopyTo(output, 4)

        Return output
    End Function

    ''' <summary>
    ''' An empty RFID sends an empty payload. The names returned are those the worker stored before
    ''' the event handler returned.
    ''' </summary>
    Friend Function GetListFromServer(Optional RFID As String = "") As String()
        m_param1 = ""
        If RFID <> "" Then
            m_param1 = RFID
        End If

        m_retValue = Nothing
        m_thread = New Thread(Sub() _GetListFromServer())
        m_thread.Start()
        RaiseEvent ToolClientEvent(20000)
        Return m_retValue
    End Function
    ''' <summary>
    ''' Return value is unused; the result is passed back through m_retValue.
    ''' </summary>
    Private Function _GetListFromServer() As String()
        Try
            Dim IP As String = clsMain.Base.UdpDiscovery.GetToolServerIP
            If IP = "" Then Return Nothing
            m_ServerIP = IP
            Dim client As New TcpClient(m_ServerIP, m_Port)
            ' Failures to set the timeouts are ignored, and the request continues with the default
            ' timeouts.
            Try
                client.SendTimeout = 15000
                client.ReceiveTimeout = 15000
            Catch ex As Exception
            End Try
            Dim stream As NetworkStream = client.GetStream()

            'send command
            Dim data() As Byte
            data = GetCommandBytes(NetworkCommand.FileListRequest, m_param1)
            stream.Write(data, 0, data.Length)
            ' Receive the TcpServer.response.
            Dim list As Byte() = New Byte(0) {}
            ' Only a FileListResonse reply is parsed; any other command leaves m_retValue as
            ' Nothing.
            If GetResponse(stream, list) = NetworkCommand.FileListResonse Then
                m_worked = True
                Dim listText = Text.Encoding.ASCII.GetString(list, 0, list.Length)
                ' Reply text has the form name,zoneCount;name,zoneCount.
                Dim parts As String() = listText.Split(CType(";", Char))
                Dim myList As New List(Of String)
                For Each s In parts
                    Try
                        ' Splitting at the last comma lets names contain commas: "Cut,Fine,3"
                        ' gives name "Cut,Fine" and count 3, kept when DeviceZoneCount is 3 or
                        ' more. Entries with no comma or a non-numeric count throw and are
                        ' skipped, so an empty reply yields an empty array.
                        Dim i As Integer = s.LastIndexOf(",")
                        Dim nameAndZoneCount As String() = New String() {s.Substring(0, i), s.Substring(i + 1)}
                        'Prüfen ob das Tool für den Rechner gilt
                        If CType(nameAndZoneCount(1), Integer) <= clsMain.Base.SystemSettings.DeviceZoneCount Then myList.Add(nameAndZoneCount(0))
                    Catch ex As Exception
                    End Try
                Next s
                m_retValue = myList.ToArray
            End If
            stream.Close()
            client.Close()
        Catch ex As Exception
        Finally
            ' Runs after exceptions and after the early return when discovery finds no server, so
            ' the waiting side is always signalled.
            RaiseEvent ToolClientEvent(0)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns m_worked as it stands when the event handler returns.
    ''' </summary>
    Friend Function GetToolFromServer(filename As String, destFilename As String) As Boolean
        m_param1 = filename
        m_param2 = destFilename

        m_thread = New Thread(AddressOf _GetToolFromServer)
        m_thread.Start()
        RaiseEvent ToolClientEvent(10000)
        Return m_worked
    End Function
    Private Sub _GetToolFromServer()
        m_worked = False
        Dim filename As String = m_param1
        Dim destFilename As String = m_param2

        Try
            Dim IP As String = clsMain.Base.UdpDiscovery.GetToolServerIP
            If IP = "" Then Exit Sub
            m_ServerIP = IP
            Dim client As New TcpClient(m_ServerIP, m_Port)
            Try
                client.SendTimeout = 15000
                client.ReceiveTimeout = 15000
            Catch ex As Exception
            End Try
            Dim stream As NetworkStream = client.GetStream()

            'send command
            Dim data() As Byte
            data = GetCommandBytes(NetworkCommand.FileRequest, filename)
            stream.Write(data, 0, data.Length)
            ' Receive the TcpServer.response.
            Dim payload As Byte() = New Byte(0) {}
            ' Only a FileResponse writes the destination; FileInfo.Create replaces an existing
            ' file, and an empty payload leaves an empty file.
            If GetResponse(stream, payload) = NetworkCommand.FileResponse Then
                Dim fileInfo As New FileInfo(destFilename)
                Dim writer = fileInfo.Create
                writer.Write(payload, 0, payload.Length)
                writer.Flush()
                writer.Close()
                m_worked = True
            End If
            stream.Close()
            client.Close()
        Catch ex As Exception
            ' Errors go to the console and the result is False.
            Console.WriteLine(ex.Message)
            m_worked = False
            Exit Sub
        Finally
            RaiseEvent ToolClientEvent(0)
        End Try
    End Sub

    ''' <summary>
    ''' The loop runs twice (2, then 1) and repeats only while the result is still Undefined after
    ''' the event returns, meaning no confirmation was read.
    ''' </summary>
    Friend Function SendToolToServer(toolname As String, filename As String) As eSendToServerResult
        m_param1 = toolname
        m_param2 = filename
        m_worked = False

        For attempt As Integer = 2 To 1 Step -1
            ' Cleared before each attempt so the previous attempt's value cannot end the loop.
            m_SendToServerResult = eSendToServerResult.Undefined
            m_thread = New Thread(AddressOf _SendToolToServer)
            m_thread.Start()
            RaiseEvent ToolClientEvent(10000)
            If m_SendToServerResult <> eSendToServerResult.Undefined Then Exit For
        Next
        Return m_SendToServerResult
    End Function
    Private Sub _SendToolToServer()
        Dim toolname As String = m_param1
        Dim filename As String = m_param2

        m_worked = False
        m_SendToServerResult = eSendToServerResult.Undefined
        Try
            Dim IP As String = clsMain.Base.UdpDiscovery.GetToolServerIP
            CentralLog.Log(CentralLog.eSeverity.Low, CentralLog.eCategory.Tools, "Send tool to: " & IP)
            If IP = "" Then Exit Sub
            m_ServerIP = IP
            Dim client As New TcpClient(m_ServerIP, m_Port)
            Try
                client.SendTimeout = 15000
                client.ReceiveTimeout = 15000
            Catch ex As Exception
            End Try
            Dim stream As NetworkStream = client.GetStream()

            Dim data As Byte()
            ' Upload order: FileAnnouncement with the tool name, a FileSend header with the file
            ' length, the raw file bytes, then one response frame.
            data = GetCommandBytes(NetworkCommand.FileAnnouncement, toolname)
            stream.Write(data, 0, data.Length)

            Dim fi = New FileInfo(filename)
            data = GetCommandBytes(NetworkCommand.FileSend, CInt(fi.Length))
            ' Writes just the 8 header bytes; the file bytes follow in a separate Write.
            stream.Write(data, 0, 8)

            Dim reader = fi.OpenRead()
            Dim dataStream = New Byte(CInt(fi.Length - 1)) {}
            reader.Read(dataStream, 0, CInt(fi.Length))
            reader.Close()
            stream.Write(dataStream, 0, CInt(fi.Length))

            Dim payload As Byte() = New Byte(0) {}
            ' Byte 0 of the payload is the status: 0 gives Success and sets m_worked, 1
            ' FailedCommonError, 2 FailedRFID. An empty payload throws and is logged; any other
            ' command leaves Undefined, which triggers the retry.
            If GetResponse(stream, payload) = NetworkCommand.FileRecievedConfirmation Then
                If payload(0) = 0 Then m_worked = True
                m_SendToServerResult = CType(payload(0), eSendToServerResult)
            End If

            stream.Close()
            client.Close()

        Catch ex As Exception
            m_worked = False
            CentralLog.Log(CentralLog.eSeverity.Medium, CentralLog.eCategory.Tools, "Sending tool failed: " & ex.ToString)
        Finally
            RaiseEvent ToolClientEvent(0)
        End Try
    End Sub
    ''' <summary>
    ''' Reads exactly one frame. Read may return fewer bytes than asked, so the header loops until
    ''' all 8 bytes arrive, then the payload loops to the declared length. Length 0 gives an empty
    ''' array. End of stream throws IOException, which each worker's Catch treats as failure.
    ''' </summary>
    Private Function GetResponse(ByRef stream As NetworkStream, ByRef payload As Byte()) As NetworkCommand
        Dim data = New Byte(7) {}
        Dim got As Integer = 0
        Do While got < 8
            Dim n As Integer = stream.Read(data, got, 8 - got)
            If n <= 0 Then Throw New IOException("Tool server closed the connection")
            got = got + n
        Loop
        Dim command As NetworkCommand = CType(BitConverter.ToInt32(data, 0), NetworkCommand)
        Dim ln = BitConverter.ToInt32(data, 4)
        Dim ptr As Integer = 0

        payload = New Byte(ln - 1) {}
        Do While ln > 0
            ' Example: a 10-byte payload arriving as 6 then 4 bytes moves ptr to 6 then 10 while
            ' ln drops to 4 then 0.
            Dim tmp As Integer = stream.Read(payload, ptr, ln)
            If tmp <= 0 Then Throw New IOException("Tool server closed the connection")
            ptr = ptr + tmp
            ln = ln - tmp
        Loop
        Return command
    End Function

    ''' <summary>
    ''' Same announcement and send sequence as a tool upload; the name is sent as ASCII, the data as
    ''' UTF-8.
    ''' </summary>
    Function SendGraphToServer(GraphName As String, Data As String) As Boolean
        m_param1 = GraphName
        m_param2 = Data
        m_worked = False
        m_thread = New Thread(AddressOf _SendGraphToServer)
        m_thread.Start()
        RaiseEvent ToolClientEvent(5000)
        Return m_worked

    End Function
    Private Sub _SendGraphToServer()
        Dim GraphName As String = m_param1
        Dim graphData As String = m_param2
        m_worked = False
        Try
            Dim IP As String = clsMain.Base.UdpDiscovery.GetToolServerIP
            If IP = "" Then Exit Sub
            m_ServerIP = IP
            Dim client As New TcpClient(m_ServerIP, m_Port)
            Try
                client.SendTimeout = 15000
                client.ReceiveTimeout = 15000
            Catch ex As Exception
            End Try
            Dim stream As NetworkStream = client.GetStream()
            Dim data As Byte()

            data = GetCommandBytes(NetworkCommand.FileAnnouncement, GraphName)
            stream.Write(data, 0, data.Length)

            'Graph Data senden
            Dim temp As Byte() = System.Text.Encoding.UTF8.GetBytes(graphData)
            data = GetCommandBytes(NetworkCommand.FileSend, temp.Length)
            stream.Write(data, 0, 8)
            stream.Write(temp, 0, temp.Length)

            Dim payload As Byte() = New Byte(0) {}
            ' Any confirmation counts as success; its status byte is not checked.
            If GetResponse(stream, payload) = NetworkCommand.FileRecievedConfirmation Then
                m_worked = True
            End If
            stream.Close()
            client.Close()
        Catch ex As Exception
            m_worked = False
        Finally
            RaiseEvent ToolClientEvent(0)
        End Try
    End Sub
    Private m_thread As Thread

    ''' <summary>
    ''' Aborts the running worker. Exceptions are swallowed, including the case where no operation
    ''' has started yet and m_thread is Nothing.
    ''' </summary>
    Sub CancelAction()
        Try
            m_thread.Abort()
        Catch ex As Exception
        End Try
    End Sub


End Class
