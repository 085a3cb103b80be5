' Drives a Linux CAN interface named can0 through command-line tools. Init configures the link and
' starts candump. Its output lines arrive on a background event, are filtered and queued, and
' ReadEventData later pulls them one at a time as CanEvent objects. Sending writes cansend
' commands into a long-lived /bin/sh started by the constructor. The shared queue is guarded by
' MyLock, and Init must run before any frame is received.
Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices

Public Class LinuxCanDriver
    Private WithEvents ReadProcess As Process
    Dim ProInf = New ProcessStartInfo
    Dim MyLock = New Object
    Dim BashProcess As Process
    Dim MyStreamWriter As StreamWriter
    ''' <summary>
    ''' Raw candump lines waiting to be parsed, filled by the output handler and drained by
    ''' ReadEventData, always under MyLock.
    ''' </summary>
    Dim q As New Queue(Of String)

    Public Sub New(ttyPort As String, baud As Integer)
        BashProcess = New Process() With {
            .StartInfo = New ProcessStartInfo("/bin/sh") With {
                .WorkingDirectory = "/RW/",
                .UseShellExecute = False,
                .RedirectStandardOutput = True,
                .RedirectStandardInput = True,
                .RedirectStandardError = False,
                .CreateNoWindow = True
            }
        }

        BashProcess.Start()
        ' Only stdin is kept, so each cansend command goes through one shell instead of starting a
        ' process per frame.
        MyStreamWriter = BashProcess.StandardInput

    End Sub

    Private Sub ReadProcess_OutputDataReceived(sender As Object, e As DataReceivedEventArgs) Handles ReadProcess.OutputDataReceived

        If e.Data IsNot Nothing Then
            If e.Data.Trim() = "" Then
                Console.WriteLine("nothing")
                Return
            End If
            ' Token 1 of a candump line is the hex identifier, for example "can0 1A2 [8] 01 ..."
            ' gives 0x1A2 = 418.
            Dim id = UInt32.Parse(e.Data.Split(New Char() {CChar(" ")}, StringSplitOptions.RemoveEmptyEntries)(1), NumberStyles.HexNumber)
            ' Frames with identifier 0 or 1537 to 1560 are dropped here and never reach
            ' ReadEventData.
            If id = 0 Or (id > 1536 And id < 1561) Then
                Return
            End If
            SyncLock MyLock
                q.Enqueue(e.Data)
            End SyncLock

        End If
    End Sub

    ''' <summary>
    ''' Returns False only when the queue is empty; a line that fails to parse is logged and still
    ''' returns True with whatever fields were set before the failure.
    ''' </summary>
    Public Function ReadEventData(<Out> ByRef canEvent As CanEvent) As Boolean

        Dim l = ""
        SyncLock MyLock
            If q.Count = 0 Then
                Return False
            End If
            l = q.Dequeue
        End SyncLock

        canEvent = New CanEvent()
        If l Is Nothing Then Return ReadEventData(canEvent)
        Try


            Dim p = l.Split(New Char() {CChar(" ")}, StringSplitOptions.RemoveEmptyEntries)
            canEvent.id = UInt32.Parse(p(1), NumberStyles.HexNumber)

            For i As Integer = 0 To 7
                ' Data bytes start at token 3, after the interface, identifier and length tokens,
                ' so a frame shorter than eight bytes throws here.
                canEvent.data(i) = Byte.Parse(p(i + 3), NumberStyles.HexNumber)
            Next
        Catch ex As Exception
            Console.WriteLine("Convert Error :(  " & ex.Message & "   l: " & l)
        End Try

        Return True
    End Function

    Public Function WriteTransmitData(id As UInteger, bytes() As Byte) As Integer
        '  cansend 
        Dim l = "can0 " & id.ToString("X3") + "#" + BitConverter.ToString(bytes)
        l = l.Replace("-", "")
        MyStreamWriter.WriteLine("")
        MyStreamWriter.WriteLine("cansend " & l)
        MyStreamWriter.Flush()
        Return 0

    End Function

    Public Function Init() As Boolean
        Try
            Console.WriteLine("Start CAN")

            Try
                Process.Start("ip", "link set can0 type can bitrate 1000000").WaitForExit()
            Catch ex As Exception
                Console.WriteLine("ip failed")
                Return False
            End Try

            Try
                Process.Start("ifconfig", "can0 up").WaitForExit()
            Catch ex As Exception
                Console.WriteLine("ifconfig failed")
                Return False
            End Try

            ProInf = New ProcessStartInfo("candump", "can0")
            ProInf.RedirectStandardOutput = True
            ProInf.UseShellExecute = False
            ' Because ReadProcess is declared WithEvents, assigning it attaches the output
            ' handler; BeginOutputReadLine then starts delivering lines.
            ReadProcess = Process.Start(ProInf)
            ReadProcess.BeginOutputReadLine()

            Console.WriteLine("Can Started")
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

End Class

Public Class CanEvent
    Enum Source
        Lokal
        Remote
    End Enum

    Public data(7) As Byte
    Public id As Object
    Public dataSource As Source = Source.Lokal

    Public Sub New(ByVal id As Object, ByVal data() As Byte)
        Me.data = data
        Me.id = id
    End Sub

    Public Sub New()

    End Sub

    Public Overrides Function ToString() As String
        ' Prints the id in base 16 and each data byte as two uppercase hex digits.
        Return "id: " & Convert.ToString(id, 16) & " " & String.Join(" ", Me.data.Select(Function(b) b.ToString("X2")).ToArray())

    End Function

End Class
