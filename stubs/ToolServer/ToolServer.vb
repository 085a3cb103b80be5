' Stand-in for the tool server, written from ToolClient's own lines.
' TCP server, default 127.0.0.1:2600, serving the mould files (*.FTF, *.FCF) of one folder.
' Usage: mono ToolServer.exe <folder> [address] [port]
' Frames: Int32 LE command, Int32 LE payload length, payload; one request per connection.
'   20 list request (payload RFID or "") -> 21 "Name.FTF,<zones>;..." (zones = <Zone> elements,
'      an RFID keeps only moulds whose Tool element has that RFID attribute)
'   25 file request (payload file name) -> 26 file bytes; unknown name: connection closed
'   22 announcement (payload file name) + 23 header and file bytes -> 24 one result byte:
'      0 stored, 1 error (bad name, unwritable), 2 RFID already used by another mould
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Xml.Linq

Public Class ToolServer
    Private m_Folder As String
    Private m_Listener As TcpListener
    Private m_Thread As Thread
    Private m_Lock As New Object

    Public Sub New(Folder As String, Address As String, Port As Integer)
        m_Folder = Folder
        m_Listener = New TcpListener(IPAddress.Parse(Address), Port)
    End Sub

    Public Sub Start()
        m_Listener.Start()
        m_Thread = New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        m_Thread.Start()
    End Sub

    Public Sub [Stop]()
        m_Listener.Stop()
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim Client As TcpClient = m_Listener.AcceptTcpClient()
                ThreadPool.QueueUserWorkItem(Sub() Serve(Client))
            Loop
        Catch ex As SocketException
            ' listener stopped
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub Serve(Client As TcpClient)
        Try
            Using Client
                Client.ReceiveTimeout = 15000
                Dim s As NetworkStream = Client.GetStream()
                Dim payload As Byte() = Nothing
                Select Case ReadFrame(s, payload)
                    Case 20
                        Send(s, 21, Encoding.ASCII.GetBytes(List(Encoding.ASCII.GetString(payload))))
                    Case 25
                        Dim file As String = FileOf(Encoding.ASCII.GetString(payload))
                        If file IsNot Nothing AndAlso IO.File.Exists(file) Then Send(s, 26, IO.File.ReadAllBytes(file))
                    Case 22
                        Dim name As String = Encoding.ASCII.GetString(payload)
                        If ReadFrame(s, payload) <> 23 Then Exit Sub
                        Send(s, 24, New Byte() {Store(name, payload)})
                End Select
            End Using
        Catch ex As Exception
            Console.WriteLine("Tool server: " & ex.Message)
        End Try
    End Sub

    Private Function ReadFrame(s As NetworkStream, ByRef payload As Byte()) As Integer
        Dim header As Byte() = ReadExactly(s, 8)
        payload = ReadExactly(s, BitConverter.ToInt32(header, 4))
        Return BitConverter.ToInt32(header, 0)
    End Function

    Private Function ReadExactly(s As NetworkStream, count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Dim got As Integer = 0
        While got < count
            Dim n As Integer = s.Read(data, got, count - got)
            If n <= 0 Then Throw New IOException("connection closed")
            got += n
        End While
        Return data
    End Function

    ' header and payload in one write
    Private Sub Send(s As NetworkStream, Command As Integer, payload As Byte())
        Dim frame(7 + payload.Length) As Byte
        BitConverter.GetBytes(Command).CopyTo(frame, 0)
        BitConverter.GetBytes(payload.Length).CopyTo(frame, 4)
        payload.CopyTo(frame, 8)
        s.Write(frame, 0, frame.Length)
    End Sub

    Private Function FileOf(Name As String) As String
        If Name = "" OrElse Name <> Path.GetFileName(Name) OrElse Name = "." OrElse Name = ".." Then Return Nothing
        Return Path.Combine(m_Folder, Name)
    End Function

    Private Function MouldFiles() As String()
        Return Directory.GetFiles(m_Folder, "*.FTF").Concat(Directory.GetFiles(m_Folder, "*.FCF")).OrderBy(Function(f) f).ToArray
    End Function

    ' RFID attribute of the Tool element and number of Zone elements; a file that is no mould XML: "", 0
    Private Shared Sub ReadMould(file As String, ByRef RFID As String, ByRef Zones As Integer)
        RFID = ""
        Zones = 0
        Try
            Dim doc As XDocument = XDocument.Load(file)
            Dim tool As XElement = doc.Descendants().FirstOrDefault(Function(e) e.Name.LocalName.ToUpper = "TOOL")
            If tool IsNot Nothing Then
                Dim a As XAttribute = tool.Attributes().FirstOrDefault(Function(x) x.Name.LocalName.ToUpper = "RFID")
                If a IsNot Nothing Then RFID = a.Value
            End If
            Zones = doc.Descendants().Count(Function(e) e.Name.LocalName.ToUpper = "ZONE")
        Catch ex As Exception
        End Try
    End Sub

    Private Function List(RFID As String) As String
        Dim parts As New List(Of String)
        SyncLock m_Lock
            For Each file In MouldFiles()
                Dim fileRFID As String = "", zones As Integer
                ReadMould(file, fileRFID, zones)
                If RFID = "" OrElse fileRFID = RFID Then parts.Add(Path.GetFileName(file) & "," & zones)
            Next
        End SyncLock
        Return String.Join(";", parts)
    End Function

    Private Function Store(Name As String, data As Byte()) As Byte
        Dim file As String = FileOf(Name)
        If file Is Nothing Then Return 1
        Try
            SyncLock m_Lock
                Dim tmp As String = Path.Combine(m_Folder, "." & Name & ".part")
                IO.File.WriteAllBytes(tmp, data)
                Dim RFID As String = "", zones As Integer
                ReadMould(tmp, RFID, zones)
                If RFID <> "" Then
                    For Each other In MouldFiles()
                        Dim otherRFID As String = "", otherZones As Integer
                        ReadMould(other, otherRFID, otherZones)
                        If otherRFID = RFID AndAlso Not Path.GetFileName(other).Equals(Name, StringComparison.OrdinalIgnoreCase) Then
                            IO.File.Delete(tmp)
                            Return 2
                        End If
                    Next
                End If
                If IO.File.Exists(file) Then IO.File.Delete(file)
                IO.File.Move(tmp, file)
            End SyncLock
            Return 0
        Catch ex As Exception
            Console.WriteLine("Tool server: " & ex.Message)
            Return 1
        End Try
    End Function
End Class

Module Program
    Sub Main(args As String())
        If args.Length < 1 Then
            Console.WriteLine("Usage: mono ToolServer.exe <folder> [address] [port]")
            Environment.Exit(2)
        End If
        Dim Address As String = If(args.Length > 1, args(1), "127.0.0.1")
        Dim Port As Integer = If(args.Length > 2, CInt(args(2)), 2600)
        Dim Server As New ToolServer(args(0), Address, Port)
        Server.Start()
        Console.WriteLine("Tool server stand-in on " & Address & ":" & Port & " serving " & Path.GetFullPath(args(0)))
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
