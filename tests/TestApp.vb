Imports System.IO

' The program keeps its state in Shared fields (clsMain.Base, paths, USB folder): tests run one at a time
' (the assembly attribute DisableTestParallelization is set once, in DialogTests.vb).

''' <summary>
''' Test helpers: a private app folder holding the shipped System files, a USB stick folder that does not
''' exist until a test creates it, and a full start of SellatorBase in that folder. The full start runs
''' /sbin/ip (UDPDiscovery): only inside the sandbox the test script sets up.
''' </summary>
Public Module TestApp

    ''' <summary>
    ''' A new app folder with System/ copied from the test output (LanguageTexts.txt, FactoryDefaultTool.FTF,
    ''' MasterClear/); Prepare may put more files in it before the start.
    ''' </summary>
    Public Function NewAppFolder() As DirectoryInfo
        Dim app As New DirectoryInfo(Path.Combine(Path.GetTempPath(), "sellator-" & Guid.NewGuid.ToString("N")))
        CopyTree(New DirectoryInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "System")), Path.Combine(app.FullName, "System"))
        clsMain.USBDirName = Path.Combine(app.FullName, "usbstick") & "/"
        Return app
    End Function

    ''' <summary>
    ''' Full start of the program's core in the folder, with the driver object the moulds need (created, never
    ''' initialised: no CAN bus is touched).
    ''' </summary>
    Public Function Start(ByVal app As DirectoryInfo) As SellatorBase
        RequireSandbox("SellatorBase runs /sbin/ip")
        Dim b As New SellatorBase(app, SellatorBase.ePlattformType.LinuxEmbedded, False)
        ' stopped as the program stops it when it ends, so no start leaves its discovery thread running
        b.UdpDiscovery.stopRunning()
        clsPlattformDependent.Hardware = New DRV_TR16("", 0)
        b.Hardware = clsPlattformDependent.Hardware
        Return b
    End Function

    ''' <summary>
    ''' Refuses a test whose code runs the device's system commands (What) outside the sandbox.
    ''' </summary>
    Public Sub RequireSandbox(ByVal What As String)
        If Environment.GetEnvironmentVariable("SANDBOX_ACTIVE") <> "1" Then
            Throw New InvalidOperationException("Run the tests through stubs/test.sh: " & What)
        End If
    End Sub

    Public Function StartNew() As SellatorBase
        Return Start(NewAppFolder())
    End Function

    ''' <summary>
    ''' The USB stick folder, created: the stick counts as plugged in.
    ''' </summary>
    Public Function PlugUSBStick() As DirectoryInfo
        Return Directory.CreateDirectory(clsMain.USBDirName)
    End Function

    ''' <summary>
    ''' Reads a file another stream of the program still holds open for writing.
    ''' </summary>
    Public Function ReadShared(ByVal fileName As String) As String
        Using sr As New StreamReader(New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return sr.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Checks Condition every Pause ms until it holds or Seconds have passed, running Round first each
    ''' time (a beat, or Application.DoEvents for Windows Forms timers). False when it never held.
    ''' </summary>
    Public Function WaitFor(ByVal Condition As Func(Of Boolean), ByVal Seconds As Integer, Optional ByVal Round As Action = Nothing, Optional ByVal Pause As Integer = 20) As Boolean
        Dim Until As Date = Now.AddSeconds(Seconds)
        Do While Now < Until
            If Round IsNot Nothing Then Round()
            If Condition() Then Return True
            System.Threading.Thread.Sleep(Pause)
        Loop
        Return Condition()
    End Function

    ''' <summary>
    ''' Deletes a test mould's file and the .bak/.tmp files saving it leaves in the tools folder.
    ''' </summary>
    Public Sub DeleteMouldFiles(ByVal Name As String)
        For Each ext As String In New String() {".FTF", ".bak", ".tmp"}
            File.Delete(Path.Combine(clsMain.ToolsPath.FullName, Name & ext))
        Next
    End Sub

    ''' <summary>
    ''' The file the heating module stand-in reads the zones with a broken sensor from.
    ''' </summary>
    Public ReadOnly Property SensorBreakFile As String
        Get
            Return If(Environment.GetEnvironmentVariable("HEATSIM_SENSORBREAK"),
                Path.Combine(If(Environment.GetEnvironmentVariable("STUB_STATE"), "/tmp/sellator-stubs"), "sensorbreak"))
        End Get
    End Property

    Private Sub CopyTree(ByVal source As DirectoryInfo, ByVal target As String)
        Directory.CreateDirectory(target)
        For Each f As FileInfo In source.GetFiles()
            f.CopyTo(Path.Combine(target, f.Name))
        Next
        For Each d As DirectoryInfo In source.GetDirectories()
            CopyTree(d, Path.Combine(target, d.Name))
        Next
    End Sub

End Module
