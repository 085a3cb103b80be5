' Stand-in for can-utils' candump on the device's CAN bus: started by the program as `candump can0` (through
' stubs/bin/candump), it runs the simulated heating module (ModuleSim.vb) and prints the module's frames in candump's
' line format. The frames the program sends arrive through stubs/bin/cansend, which appends "III#HEX" lines to the
' FIFO <STUB_STATE>/can0.fifo.
' Environment: STUB_STATE (state dir, default /tmp/sellator-stubs), HEATSIM_ZONES (zones simulated from the start,
' default 16), HEATSIM_SENSORBREAK (file listing zone numbers with a broken sensor, default <STUB_STATE>/sensorbreak).
Imports System.IO
Imports System.Threading

Module Program
    Private ReadOnly m_OutLock As New Object
    ' The raw stdout stream: Mono's Console.Out swallows write errors, so a closed pipe would go unnoticed.
    Private ReadOnly m_Out As New StreamWriter(Console.OpenStandardOutput())

    Sub Main(args() As String)
        Dim state As String = If(Environment.GetEnvironmentVariable("STUB_STATE"), "/tmp/sellator-stubs")
        Dim zones As Integer = CInt(If(Environment.GetEnvironmentVariable("HEATSIM_ZONES"), "16"))
        Dim breakFile As String = If(Environment.GetEnvironmentVariable("HEATSIM_SENSORBREAK"), Path.Combine(state, "sensorbreak"))
        Dim sim As New ModuleSim(zones, breakFile, AddressOf PrintFrame)

        Dim reader As New Thread(Sub() ReadFifo(Path.Combine(state, "can0.fifo"), sim)) With {.IsBackground = True}
        reader.Start()
        Do
            sim.Tick()
            Thread.Sleep(200)
        Loop
    End Sub

    Private Sub ReadFifo(fifo As String, sim As ModuleSim)
        ' Opened for reading and writing: this handle is also the writer that keeps the FIFO from reporting EOF.
        Using fs As New FileStream(fifo, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
            Using sr As New StreamReader(fs)
                Do
                    Dim line = sr.ReadLine()
                    If line Is Nothing Then Exit Do
                    Dim id As Integer, data() As Byte = Nothing
                    If ModuleSim.ParseFrame(line, id, data) Then sim.Receive(id, data)
                Loop
            End Using
        End Using
    End Sub

    Private Sub PrintFrame(id As Integer, data() As Byte)
        SyncLock m_OutLock
            Try
                m_Out.Write(ModuleSim.CandumpLine(id, data) & vbLf)
                m_Out.Flush()
            Catch ex As IOException
                ' The program that read this output is gone: end with it.
                Environment.Exit(0)
            End Try
        End SyncLock
    End Sub
End Module
