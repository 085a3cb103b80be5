' Stand-in for the heating module on the CAN bus (the power controllers DRV_TR16 drives, nodes 7-10 and 13-16).
' Written from the frames DRV_TR16 itself sends and reads: it answers the version reads,
' acknowledges and remembers every SDO write, answers SDO reads, and sends per node the cyclic status word,
' temperature, rate level and current of its four zones. Temperatures are computed: a zone in mode 2 heats toward
' its setpoint with a first-order lag, a zone that is off cools toward room temperature.
' Used by the candump stand-in (Program.vb) and by the slave device stand-in (stubs/SlaveDevice).
Imports System.Collections.Generic
Imports System.IO
Imports System.Text

Public Class ModuleSim
    Const Ambient As Double = 25.0
    Const TauHeat As Double = 30.0
    Const TauCool As Double = 60.0
    Const InstalledAmps As Double = 4.0
    Const DiagnosisSeconds As Double = 5.0

    Private Class Zone
        Public No As Integer
        Public Temp As Double = Ambient
        Public Mode As Integer
        Public ModeSince As Date = Date.Now
        Public Output As Double
        Public Broken As Boolean
    End Class

    Private Class Node
        Public Zones(3) As Zone
        Public VersionReads As Integer
        ' Last written value per (index, sub), key = index * 256 + sub.
        Public Values As New Dictionary(Of Integer, Integer)
        ' Controller diagnostic state read at 0x1103: 6 = normal operation.
        Public DiagState As Integer = 6
        Public DiagSince As Date = Date.Now
    End Class

    Private ReadOnly m_Nodes As New SortedDictionary(Of Integer, Node)
    Private ReadOnly m_Send As Action(Of Integer, Byte())
    Private ReadOnly m_BreakFile As String
    Private ReadOnly m_Lock As New Object
    Private m_LastTick As Date = Date.Now

    ''' <summary>
    ''' zoneCount gives the nodes sent from the start (zones \ 4 controllers at nodes 7.., 5 and 6 skipped); a node the
    ''' driver addresses is added when first addressed. breakFile lists zone numbers whose sensor is broken.
    ''' send receives every frame the module puts on the bus.
    ''' </summary>
    Public Sub New(zoneCount As Integer, breakFile As String, send As Action(Of Integer, Byte()))
        m_Send = send
        m_BreakFile = breakFile
        For i As Integer = 1 To zoneCount \ 4
            GetNode(If(i > 4, i + 8, i + 6))
        Next
    End Sub

    Private Function GetNode(n As Integer) As Node
        Dim node As Node = Nothing
        If Not m_Nodes.TryGetValue(n, node) Then
            node = New Node
            Dim ctrl As Integer = n - 6
            If ctrl > 4 Then ctrl -= 2
            For s As Integer = 0 To 3
                node.Zones(s) = New Zone With {.No = (ctrl - 1) * 4 + s + 1}
            Next
            m_Nodes.Add(n, node)
        End If
        Return node
    End Function

    ''' <summary>
    ''' Parses a cansend argument "III#HEX" (9 data bytes accepted, the first 8 used). Returns False when it is none.
    ''' </summary>
    Public Shared Function ParseFrame(text As String, ByRef id As Integer, ByRef data() As Byte) As Boolean
        Dim p = text.Trim().Split("#"c)
        If p.Length <> 2 Then Return False
        Try
            id = Convert.ToInt32(p(0), 16)
            data = New Byte(7) {}
            For i As Integer = 0 To Math.Min(p(1).Length \ 2, 8) - 1
                data(i) = Convert.ToByte(p(1).Substring(i * 2, 2), 16)
            Next
        Catch ex As FormatException
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' A frame put on the bus by the driver. Only SDO requests (0x601-0x67F) of nodes from 7 are answered; NMT and
    ''' everything else is accepted silently.
    ''' </summary>
    Public Sub Receive(id As Integer, data() As Byte)
        If id < &H607 OrElse id > &H67F Then Return
        SyncLock m_Lock
            Dim n As Integer = id - &H600
            Dim node = GetNode(n)
            Dim cmd As Byte = data(0)
            Dim idx As Integer = data(1) + data(2) * 256
            Dim subIdx As Integer = data(3)
            Dim reply(7) As Byte
            If idx = &H100A Then
                ' The driver reads bootloader, software and hardware version in that order, stage by stage.
                Dim texts() As String = {"BL 1.00", "TR16.10", "HW 1.00"}
                Encoding.ASCII.GetBytes(texts(node.VersionReads Mod 3), 0, 7, reply, 1)
                node.VersionReads += 1
            ElseIf cmd = &H2B OrElse cmd = &H2F OrElse cmd = &H22 OrElse cmd = &H23 OrElse cmd = &H27 Then
                Dim value As Integer
                Select Case cmd
                    Case &H2F : value = data(4)
                    Case &H2B : value = data(4) + data(5) * 256
                    Case Else : value = BitConverter.ToInt32(data, 4)
                End Select
                node.Values(idx * 256 + subIdx) = value
                If idx = &H2421 AndAlso subIdx >= 1 AndAlso subIdx <= 4 Then
                    node.Zones(subIdx - 1).Mode = value
                    node.Zones(subIdx - 1).ModeSince = Date.Now
                ElseIf idx = &H1508 Then
                    DiagnosticStart(node, value)
                End If
                reply(0) = &H60
                reply(1) = data(1) : reply(2) = data(2) : reply(3) = data(3)
            ElseIf cmd = &H40 Then
                Dim v As Integer = ReadValue(node, idx, subIdx)
                reply(0) = &H4B
                reply(1) = data(1) : reply(2) = data(2) : reply(3) = data(3)
                reply(4) = CByte(v And &HFF) : reply(5) = CByte((v >> 8) And &HFF)
            Else
                Return
            End If
            m_Send(&H580 + n, reply)
        End SyncLock
    End Sub

    ' 0x1508 DiagnosticStart: 2 = normal operation; 1 steps start (0) → diagnosis running (3) → done (4) → start.
    Private Sub DiagnosticStart(node As Node, value As Integer)
        If value = 2 Then
            node.DiagState = 6
        ElseIf value = 1 Then
            node.DiagState = If(node.DiagState = 0, 3, 0)
        End If
        node.DiagSince = Date.Now
    End Sub

    Private Function ReadValue(node As Node, idx As Integer, subIdx As Integer) As Integer
        Dim zone As Zone = If(subIdx >= 1 AndAlso subIdx <= 4, node.Zones(subIdx - 1), Nothing)
        Select Case idx
            Case &H1103
                ' Factor 10 on the wire (DRV_TR16 defines DiagnosticStateMachine with factor 10).
                Return node.DiagState * 10
            Case &H2400
                If zone IsNot Nothing Then Return CInt(InstalledAmps * zone.Output)
            Case &H2401, &H150C
                Return 0
        End Select
        Dim v As Integer = 0
        node.Values.TryGetValue(idx * 256 + subIdx, v)
        Return v
    End Function

    Private Function ReadBrokenZones() As HashSet(Of Integer)
        Dim broken As New HashSet(Of Integer)
        Try
            If m_BreakFile <> "" AndAlso File.Exists(m_BreakFile) Then
                For Each s In File.ReadAllText(m_BreakFile).Split(New Char() {" "c, ","c, ControlChars.Lf, ControlChars.Cr, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                    Dim z As Integer
                    If Integer.TryParse(s, z) Then broken.Add(z)
                Next
            End If
        Catch ex As IOException
        End Try
        Return broken
    End Function

    ''' <summary>
    ''' Advances the zones by the time since the last call and sends per node 0x180+n (rate level %·10),
    ''' 0x280+n (status word), 0x380+n (temperature °C·10, int16) and 0x480+n (current A·100).
    ''' </summary>
    Public Sub Tick()
        Dim broken = ReadBrokenZones()
        SyncLock m_Lock
            Dim now = Date.Now
            Dim dt As Double = (now - m_LastTick).TotalSeconds
            m_LastTick = now
            For Each kv In m_Nodes
                Dim node = kv.Value
                If node.DiagState = 3 AndAlso (now - node.DiagSince).TotalSeconds > DiagnosisSeconds Then node.DiagState = 4
                Dim rate(3), status(3), temp(3), current(3) As Integer
                For s As Integer = 0 To 3
                    Dim z = node.Zones(s)
                    z.Broken = broken.Contains(z.No)
                    ' A zone diagnosis reports mode 3 for a while, then 0 without the adaption error bit (= successful).
                    If z.Mode = 3 AndAlso (now - z.ModeSince).TotalSeconds > DiagnosisSeconds Then z.Mode = 0
                    Dim target As Double = Ambient
                    z.Output = 0
                    If Not z.Broken Then
                        Select Case z.Mode
                            Case 2
                                Dim sp As Double = 0
                                If node.Values.ContainsKey(&H7450 * 256 + s + 1) Then sp = node.Values(&H7450 * 256 + s + 1) / 10
                                target = Math.Max(sp, Ambient)
                                z.Output = Math.Max(0, Math.Min(100, 20 + 5 * (sp - z.Temp)))
                            Case 1
                                ' Adaption: the heating register drives the output written at 0x7402 (%·10).
                                If node.Values.ContainsKey(&H7402 * 256 + s + 1) Then z.Output = Math.Max(0, Math.Min(100, node.Values(&H7402 * 256 + s + 1) / 10))
                                target = Ambient + 2 * z.Output
                        End Select
                    End If
                    Dim tau As Double = If(target > z.Temp, TauHeat, TauCool)
                    z.Temp += (target - z.Temp) * (1 - Math.Exp(-dt / tau))
                    rate(s) = CInt(z.Output * 10)
                    status(s) = (z.Mode And &HF) Or If(z.Broken, &H20, 0)
                    temp(s) = If(z.Broken, &H7FFF, CInt(z.Temp * 10))
                    current(s) = CInt(InstalledAmps * z.Output)
                Next
                m_Send(&H180 + kv.Key, Words(rate))
                m_Send(&H280 + kv.Key, Words(status))
                m_Send(&H380 + kv.Key, Words(temp))
                m_Send(&H480 + kv.Key, Words(current))
            Next
        End SyncLock
    End Sub

    Private Shared Function Words(values() As Integer) As Byte()
        Dim data(7) As Byte
        For i As Integer = 0 To 3
            data(i * 2) = CByte(values(i) And &HFF)
            data(i * 2 + 1) = CByte((values(i) >> 8) And &HFF)
        Next
        Return data
    End Function

    ''' <summary>
    ''' A frame in candump's line format, e.g. "  can0  387   [8]  FA 00 FA 00 FA 00 FA 00".
    ''' </summary>
    Public Shared Function CandumpLine(id As Integer, data() As Byte) As String
        Return "  can0  " & id.ToString("X3") & "   [8]  " & String.Join(" ", Array.ConvertAll(data, Function(b) b.ToString("X2")))
    End Function
End Class
