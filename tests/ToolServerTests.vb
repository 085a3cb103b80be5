Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

' ToolClient (through Tools and ToolFileItem, as the program uses it) against the tool server
' stand-in (stubs/ToolServer) on 127.0.0.1:2600. Runs in the private namespace InterfaceTestHost needs.
<Collection("SellatorBase")>
Public Class ToolServerTests
    Implements IDisposable

    ''' <summary>
    ''' Shared because xUnit builds a new instance for every test while the handler below is added
    ''' only once. As an AutoResetEvent, each Set releases a single waiting call and then resets.
    ''' </summary>
    Private Shared ReadOnly m_Done As New AutoResetEvent(False)
    ''' <summary>
    ''' Shared guard so the handler is added only on the first construction. Without it, every test
    ''' would add one more handler to the ToolClient event.
    ''' </summary>
    Private Shared m_Attached As Boolean
    ''' <summary>
    ''' A fresh folder per test instance, so files a test uploads or writes never show up in another
    ''' test's server listing.
    ''' </summary>
    Private ReadOnly m_Folder As String = Path.Combine(InterfaceTestHost.AppDir, "server-" & Guid.NewGuid.ToString("N"))
    Private m_Server As Global.ToolServer

    ''' <summary>
    ''' Runs before every test. It points the client at loopback, gives the server two moulds and
    ''' starts it on port 2600, the port the raw-socket tests below also dial.
    ''' </summary>
    Public Sub New()
        Dim b As SellatorBase = InterfaceTestHost.Base()
        b.SystemSettings.ToolServerIP = "127.0.0.1"
        If Not m_Attached Then
            ' callers read ToolClient's result after its first event: a handler waits for the worker's 0
            AddHandler b.ToolClient.ToolClientEvent, Sub(ms As Integer)
                                                        ' A first event with a non-zero value blocks the
                                                        ' raising thread until the worker's 0 arrives. For
                                                        ' example, an event with 5000 waits up to 5 s, then
                                                        ' the 0 event sets m_Done and releases it.
                                                        If ms = 0 Then m_Done.Set() Else m_Done.WaitOne(ms)
                                                    End Sub
            m_Attached = True
        End If
        Directory.CreateDirectory(m_Folder)
        ' Only ServerA carries the RFID R1, which is what the RFID filter assertion relies on.
        File.WriteAllText(Path.Combine(m_Folder, "ServerA.FTF"), InterfaceTestHost.MouldXml("ServerA", "R1", 180, 190))
        File.WriteAllText(Path.Combine(m_Folder, "ServerB.FTF"), InterfaceTestHost.MouldXml("ServerB", "", 150, 160))
        m_Server = New Global.ToolServer(m_Folder, "127.0.0.1", 2600)
        m_Server.Start()
    End Sub

    ''' <summary>
    ''' Stops the server after each test so the next constructor can start a new one on the same
    ''' port.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        m_Server.Stop()
    End Sub

    ''' <summary>
    ''' Returns file names in the order GetToolFileItems gives them. The assertions compare whole
    ''' arrays, so that order matters. The default empty RFID yields both moulds in the first test.
    ''' </summary>
    Private Shared Function ServerItems(Optional RFID As String = "") As String()
        Return InterfaceTestHost.Base().Tools.GetToolFileItems(SellatorBase.eToolLocation.tlServer, RFID).Select(Function(i) i.Filename).ToArray
    End Function

    <Fact>
    Public Sub ListsTheServersMouldsAndFiltersByRFID()
        Assert.Equal(New String() {"ServerA.FTF", "ServerB.FTF"}, ServerItems())
        Assert.Equal(New String() {"ServerA.FTF"}, ServerItems("R1"))
    End Sub

    <Fact>
    Public Sub DownloadStoresTheServersFileLocally()
        Dim item As ToolFileItem = InterfaceTestHost.Base().Tools.GetToolFileItems(SellatorBase.eToolLocation.tlServer).First(Function(i) i.Filename = "ServerB.FTF")
        Dim local As String = Path.Combine(clsMain.ToolsPath.FullName, "ServerB.FTF")
        ' The local copy is longer than the server's file. A download that overwrote the file
        ' without cutting it to length would leave trailing bytes, and the byte comparison would
        ' fail.
        File.WriteAllText(local, "an older and much longer local copy of the mould ................................................................................................................................................................................................")
        Assert.True(item.CopyTo(SellatorBase.eToolLocation.tlLocal, False))
        Assert.Equal(File.ReadAllBytes(Path.Combine(m_Folder, "ServerB.FTF")), File.ReadAllBytes(local))
    End Sub

    <Fact>
    Public Sub UploadChangesTheServersFile()
        ' Writes different values into the local ServerA before listing local items, so a
        ' successful upload visibly changes the server's copy.
        File.WriteAllText(Path.Combine(clsMain.ToolsPath.FullName, "ServerA.FTF"), InterfaceTestHost.MouldXml("ServerA", "R1", 230, 240))
        Dim item As ToolFileItem = InterfaceTestHost.Base().Tools.GetToolFileItems(SellatorBase.eToolLocation.tlLocal).First(Function(i) i.Filename = "ServerA.FTF")
        Assert.True(item.CopyTo(SellatorBase.eToolLocation.tlServer, False))
        Assert.Equal(File.ReadAllBytes(Path.Combine(clsMain.ToolsPath.FullName, "ServerA.FTF")), File.ReadAllBytes(Path.Combine(m_Folder, "ServerA.FTF")))
    End Sub

    <Fact>
    Public Sub CopiesFromTheServerToTheStickAndFromTheStickToTheServer()
        Dim b As SellatorBase = InterfaceTestHost.Base()
        ' A new existing folder stands in for a plugged-in stick. It keeps the trailing "/" that
        ' NewAppFolder also gives USBDirName.
        clsMain.USBDirName = Directory.CreateDirectory(Path.Combine(InterfaceTestHost.AppDir, "stick-" & Guid.NewGuid.ToString("N"))).FullName & "/"
        Dim item As ToolFileItem = b.Tools.GetToolFileItems(SellatorBase.eToolLocation.tlServer).First(Function(i) i.Filename = "ServerB.FTF")
        Assert.True(item.CopyTo(SellatorBase.eToolLocation.tlUSB, False))
        Assert.Equal(File.ReadAllBytes(Path.Combine(m_Folder, "ServerB.FTF")), File.ReadAllBytes(Path.Combine(clsMain.USBDirName, "ServerB.FTF")))

        ' New values on the stick, so the second copy must replace what the server holds.
        File.WriteAllText(Path.Combine(clsMain.USBDirName, "ServerA.FTF"), InterfaceTestHost.MouldXml("ServerA", "R1", 250, 260))
        item = b.Tools.GetToolFileItems(SellatorBase.eToolLocation.tlUSB).First(Function(i) i.Filename = "ServerA.FTF")
        Assert.True(item.CopyTo(SellatorBase.eToolLocation.tlServer, False))
        Assert.Equal(File.ReadAllBytes(Path.Combine(clsMain.USBDirName, "ServerA.FTF")), File.ReadAllBytes(Path.Combine(m_Folder, "ServerA.FTF")))
    End Sub

    ' A mould sent as one frame made by GetFileBytes after its announcement.
    <Fact>
    Public Sub FileFrameFromGetFileBytesIsStoredByTheServer()
        ' The local file gets a random name outside the tools folder. The server must therefore
        ' store the frame under the name carried by the announcement.
        Dim local As String = Path.Combine(InterfaceTestHost.AppDir, "frame-" & Guid.NewGuid.ToString("N") & ".FTF")
        File.WriteAllText(local, InterfaceTestHost.MouldXml("ServerC", "", 170, 180))
        Using c As New TcpClient("127.0.0.1", 2600)
            ' With a receive timeout, the 9-byte read below fails after 5 s instead of hanging if
            ' the server answers with fewer bytes.
            c.ReceiveTimeout = 5000
            Dim s As NetworkStream = c.GetStream()
            Dim announcement As Byte() = ToolClient.GetCommandBytes(ToolClient.NetworkCommand.FileAnnouncement, "ServerC.FTF")
            s.Write(announcement, 0, announcement.Length)
            Dim frame As Byte() = ToolClient.GetFileBytes(ToolClient.NetworkCommand.FileSend, local)
            s.Write(frame, 0, frame.Length)
            Assert.Equal(New Byte() {24, 0, 0, 0, 1, 0, 0, 0, 0}, New BinaryReader(s).ReadBytes(9))
        End Using
        ' The file is found as ServerC.FTF, the announced name, not as the frame-… name of the
        ' sent file.
        Assert.Equal(File.ReadAllBytes(local), File.ReadAllBytes(Path.Combine(m_Folder, "ServerC.FTF")))
    End Sub

    ' The main window's Moulds panel (frmMain, not shown) as an operator uses it: Server lists the server's moulds,
    ' Load downloads one and makes it the active mould, Copy of a local mould after the server list uploads it.
    <Fact>
    Public Sub MouldsPanelListsLoadsAndUploadsServerMoulds()
        Dim b As SellatorBase = InterfaceTestHost.Base()
        Dim previous As Tool = b.Tools.ActiveTool
        Dim local As String = Path.Combine(clsMain.ToolsPath.FullName, "ServerB.FTF")
        ' Removing the local ServerB means Load has to download it from the server.
        File.Delete(local)
        Dim frm As New frmMain
        ' The list and the Click handlers are private to frmMain, so reflection reaches them.
        ' Press passes the form itself as sender.
        Dim list = CType(GetType(frmMain).GetField("m_lstMoulds", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frm), ListBox)
        Dim Press = Sub(Handler As String) GetType(frmMain).GetMethod(Handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, {frm, EventArgs.Empty})
        Try
            Press("btnServer_Click")
            Assert.Equal({"ServerA", "ServerB"}, list.Items.Cast(Of ToolFileItem).Select(Function(i) i.Toolname))
            ' Index 1 is ServerB, given the order asserted on the line before.
            list.SelectedIndex = 1
            Press("btnLoad_Click")
            Assert.Equal("ServerB", b.Tools.ActiveTool.Name)
            Assert.Equal(4, b.Tools.ActiveTool.Zones.Count)

            ' Restores the earlier mould before writing the local ServerB with values that differ
            ' from the server's copy.
            b.Tools.ActiveTool = previous
            File.WriteAllText(local, InterfaceTestHost.MouldXml("ServerB", "", 210, 220))
            ' Switches the list to local moulds, so the selected ServerB is the local file that
            ' Copy then uploads.
            Press("btnLocal_Click")
            list.SelectedItem = list.Items.Cast(Of ToolFileItem).First(Function(i) i.Toolname = "ServerB")
            Press("btnCopy_Click")
            Assert.Equal(File.ReadAllBytes(local), File.ReadAllBytes(Path.Combine(m_Folder, "ServerB.FTF")))
        Finally
            ' Runs even when an assertion fails, so later tests see the earlier active mould.
            b.Tools.ActiveTool = previous
            frm.Dispose()
        End Try
    End Sub

    ' Discovery started again on a port of its own: a master's search from 127.0.0.2 makes the searching slave
    ' answer by broadcast, which fails on loopback alone; the tool server's packet after it is still taken.
    <Fact>
    Public Sub DiscoveryRestartedGoesOnAfterAFailedAnswerAndFindsTheToolServer()
        ' Uses port 2610 rather than the program's discovery port, which TestApp.Start stops.
        Dim d As New UDPDiscovery(2610)
        d.MyFeatures = DiscoveryData.Features.SlaveSearching
        d.StartServer()
        d.Restart()
        Try
            Using peer As New UdpClient(New IPEndPoint(IPAddress.Parse("127.0.0.2"), 0))
                ' The M packet is the master's search that makes the slave answer and fail. The T
                ' packet after it must still be recorded.
                For Each packet As String In {"M;Vario;1;8;16;;", "T;ToolServer;1;0;8;;"}
                    peer.Send(Text.Encoding.ASCII.GetBytes(packet), packet.Length, "127.0.0.1", 2610)
                Next
                ' Polls for up to 5 s with no Round action, because discovery runs on its own
                ' thread.
                Assert.True(WaitFor(Function() d.Discoverd.Any(Function(x) x.Identifier = "T"), 5))
            End Using
        Finally
            ' Ends the discovery thread even if the wait failed.
            d.stopRunning()
        End Try
    End Sub

    <Fact>
    Public Sub ServerDownGivesNoListAndKeepsTheLocalMould()
        ' The item is fetched while the server still runs, so the download below targets a server
        ' that has just gone.
        Dim item As ToolFileItem = InterfaceTestHost.Base().Tools.GetToolFileItems(SellatorBase.eToolLocation.tlServer).First(Function(i) i.Filename = "ServerA.FTF")
        Dim local As String = Path.Combine(clsMain.ToolsPath.FullName, "ServerA.FTF")
        File.WriteAllText(local, InterfaceTestHost.MouldXml("ServerA", "R1", 210, 220))
        m_Server.Stop()
        ' A stopped server gives an empty list, not an exception.
        Assert.Empty(ServerItems())
        Assert.False(item.CopyTo(SellatorBase.eToolLocation.tlLocal, False))
        Assert.True(File.Exists(local))
    End Sub

    <Fact>
    Public Sub ServerClosingMidReplyEndsTheRequest()
        ' Frees port 2600 for a raw listener that answers with a truncated reply.
        m_Server.Stop()
        Dim cut As New TcpListener(IPAddress.Loopback, 2600)
        cut.Start()
        Try
            Dim serverSide As Task = Task.Run(Sub()
                                                  Using c As TcpClient = cut.AcceptTcpClient()
                                                      Dim header(7) As Byte
                                                      c.GetStream.Read(header, 0, 8)
                                                      ' Reads the request header, then as many payload
                                                      ' bytes as the Int32 at offset 4 gives.
                                                      c.GetStream.Read(New Byte(99) {}, 0, BitConverter.ToInt32(header, 4))
                                                      ' 18 bytes are 8 header bytes plus 10 more. The
                                                      ' header announces 100 bytes, so the connection
                                                      ' closes 90 bytes short when Using ends.
                                                      Dim reply(17) As Byte
                                                      BitConverter.GetBytes(21).CopyTo(reply, 0)
                                                      BitConverter.GetBytes(100).CopyTo(reply, 4)
                                                      c.GetStream.Write(reply, 0, reply.Length)
                                                  End Using
                                              End Sub)
            ' Runs on another task, so a client that keeps reading shows as a 20 s timeout instead
            ' of a hung test run.
            Dim list As Task(Of String()) = Task.Run(Function() ServerItems())
            Assert.True(list.Wait(20000), "ToolClient still reading after the server closed")
            Assert.Empty(list.Result)
        Finally
            ' Releases port 2600 whatever the outcome.
            cut.Stop()
        End Try
    End Sub
End Class
