' Stand-in for the DMS pressure box, written from DMSCtrl's own lines. TCP server, default
' 127.0.0.1:7360. Usage: mono DmsBox.exe [address] [port] [decimals: sent after a dot with every pressure]
' Answers $IHMVER, echoes $IHMRUN (and starts a new pressure cycle on it), answers $IHMIP with ok,
' and streams "$IHMDAT" lines with 16 integer pressures at 50 lines a second. A cycle rises for
' 10 samples to a peak of 200 + 10 * channel, holds 20, falls over 15 and stays 0 until the next
' $IHMRUN. Every third cycle channel 1 loses half its pressure while holding (a bad curve). Input 1
' is reported active ($IHMGET,1,0) while pressure is applied, inactive ($IHMGET,1,1) otherwise.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Private m_Decimals As String = ""

    Sub Main(args As String())
        Dim Address As String = If(args.Length > 0, args(0), "127.0.0.1")
        Dim Port As Integer = If(args.Length > 1, CInt(args(1)), 7360)
        If args.Length > 2 Then m_Decimals = "." & args(2)
        Dim Listener As New TcpListener(IPAddress.Parse(Address), Port)
        Listener.Start()
        Console.WriteLine("DMS box stand-in on " & Address & ":" & Port)
        Do
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            Dim T As New Thread(Sub() Serve(Client))
            T.IsBackground = True
            T.Start()
        Loop
    End Sub

    Private Class Session
        Public Writer As StreamWriter
        Public Pos As Integer = 0
        Public Cycle As Integer = 1
        Public Closed As Boolean = False

        Public Sub Send(Line As String)
            SyncLock Me
                Writer.Write(Line & vbCrLf)
                Writer.Flush()
            End SyncLock
        End Sub
    End Class

    Private Sub Serve(Client As TcpClient)
        Console.WriteLine("connected")
        Dim S As New Session
        S.Writer = New StreamWriter(Client.GetStream())
        Dim Streamer As New Thread(Sub() Stream(S))
        Streamer.IsBackground = True
        Streamer.Start()
        Try
            Dim Reader As New StreamReader(Client.GetStream())
            Do
                Dim Line As String = Reader.ReadLine()
                If Line Is Nothing Then Exit Do
                Dim f As String() = Line.Split(","c)
                Select Case f(0)
                    Case "$IHMVER"
                        S.Send("$IHMVER,1.0,1.0")
                    Case "$IHMRUN"
                        SyncLock S
                            If S.Pos > 5 Then S.Cycle += 1
                            S.Pos = 0
                        End SyncLock
                        S.Send("$IHMRUN," & f(1))
                        Console.WriteLine("run mode " & f(1) & ", cycle " & S.Cycle)
                    Case "$IHMIP"
                        S.Send("$IHMIP,ok")
                        Console.WriteLine("new address " & f(1))
                End Select
            Loop
        Catch ex As Exception
        End Try
        S.Closed = True
        Client.Close()
        Console.WriteLine("disconnected")
    End Sub

    Private Sub Stream(S As Session)
        Dim Clock As Stopwatch = Stopwatch.StartNew()
        Dim Count As Long = 0
        Dim LastInput As Boolean = False
        Try
            Do Until S.Closed
                Dim Line As String = "$IHMDAT"
                Dim Input As Boolean
                SyncLock S
                    For Ch As Integer = 1 To 16
                        Line &= "," & Pressure(Ch, S.Pos, S.Cycle Mod 3 = 0) & m_Decimals
                    Next
                    Input = S.Pos < 45
                    S.Pos += 1
                End SyncLock
                S.Send(Line)
                If Input <> LastInput Then
                    S.Send("$IHMGET,1," & If(Input, 0, 1))
                    LastInput = Input
                End If
                Count += 1
                Dim Wait As Long = Count * 20 - Clock.ElapsedMilliseconds
                If Wait > 0 Then Thread.Sleep(CInt(Wait))
            Loop
        Catch ex As Exception
        End Try
    End Sub

    Private Function Pressure(Ch As Integer, Pos As Integer, Fault As Boolean) As Integer
        Dim Peak As Integer = 200 + 10 * Ch
        If Pos < 10 Then Return Peak * Pos \ 10
        If Pos < 30 Then Return If(Fault And Ch = 1, Peak \ 2, Peak)
        If Pos < 45 Then Return Peak * (45 - Pos) \ 15
        Return 0
    End Function
End Module
