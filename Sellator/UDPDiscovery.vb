Imports System.Threading

Public Class UDPDiscovery
  ''' <summary>
  ''' Unused text constant; none of the methods here reads it.
  ''' </summary>
  Private Const RequestString As String = "Sellator Discovery Request"
  ''' <summary>
  ''' Port for both receive sockets and the broadcast target. The field initializer for
  ''' m_BroadcastEndpoint captures the default 2600, so any code that changes this port must rebuild
  ''' that endpoint too, as the port constructor does.
  ''' </summary>
  Private m_UPDPort As Integer = 2600

  Private m_UDPSender As Net.Sockets.UdpClient
  Private m_UDPReciever As Net.Sockets.UdpClient
  ''' <summary>
  ''' Second receiver, bound to IPAddress.Any on the same port. HandleServer reads it only when the
  ''' broadcast-bound receiver has nothing waiting.
  ''' </summary>
  Private m_UDPLinuxReciever As Net.Sockets.UdpClient

  Private m_Thread As Thread
  ''' <summary>
  ''' Guards m_Discoverd, which the discovery thread writes in HandleData and the timer prunes in
  ''' m_Timer_Tick.
  ''' </summary>
  Private m_Lock As New Object
  Private m_running As Boolean = True

  Private m_MyDiscoveryData As DiscoveryData
  ''' <summary>
  ''' Holds one entry per remote IP address. HandleData replaces an earlier entry from the same
  ''' address, and m_Timer_Tick drops entries older than a minute.
  ''' </summary>
  Private m_Discoverd As New List(Of DiscoveryData)
  Private m_BroadcastEndpoint As System.Net.EndPoint = New System.Net.IPEndPoint(System.Net.IPAddress.Broadcast, m_UPDPort)
  Private m_IsServer As Boolean = False

  Public ReadOnly Property Discoverd() As List(Of DiscoveryData)
    Get
      SyncLock m_Lock
        ' Returns a copy taken under the lock, so callers can enumerate it while the discovery
        ' thread keeps changing the list.
        Return New List(Of DiscoveryData)(m_Discoverd)
      End SyncLock
    End Get
  End Property

  Public Property MyFeatures() As DiscoveryData.Features
    Get
      Return m_MyDiscoveryData.SelectedFeatures
    End Get

    Set(ByVal value As DiscoveryData.Features)
      m_MyDiscoveryData.SelectedFeatures = value
    End Set
  End Property


  ''' <summary>
  ''' Server mode advertises a fixed name with the given features and version. Client mode
  ''' advertises a random name from "FitronTP 1" to "FitronTP 19", because the upper bound of
  ''' Random.Next is exclusive, with only the Monitor feature. Either mode opens the sockets and
  ''' starts a 1 s tick.
  ''' </summary>
  Public Sub New(ByVal isServer As Boolean, ByVal features As DiscoveryData.Features, Optional Version As String = "0.0.99")
    m_IsServer = isServer
    m_MyDiscoveryData = New DiscoveryData
    If isServer Then
      m_MyDiscoveryData.ZoneCount = 0
      m_MyDiscoveryData.Name = "ToolServer"
      m_MyDiscoveryData.SelectedFeatures = features
      m_MyDiscoveryData.Version = Version
    Else
      m_MyDiscoveryData.ZoneCount = clsMain.Base.SystemSettings.DeviceZoneCount
      Dim r As New Random
      m_MyDiscoveryData.Name = "FitronTP " & r.Next(1, 20)
      m_MyDiscoveryData.SelectedFeatures = DiscoveryData.Features.Monitor
    End If
    StartServer()

    m_Timer.Interval = 1000
    m_Timer.Enabled = True

  End Sub
  ''' <summary>
  ''' This constructor leaves m_IsServer False and never calls StartServer, so no sockets exist
  ''' until StartServer or Restart runs. It picks the advertised name by platform type.
  ''' </summary>
  Public Sub New(ByVal mUpdPort As Integer)
    m_UPDPort = mUpdPort
    m_BroadcastEndpoint = New System.Net.IPEndPoint(System.Net.IPAddress.Broadcast, mUpdPort)
    m_MyDiscoveryData = New DiscoveryData
    m_MyDiscoveryData.ZoneCount = clsMain.Base.SystemSettings.DeviceZoneCount
    If clsMain.PlattformType = SellatorBase.ePlattformType.WindowsCE Then
      m_MyDiscoveryData.Name = "fitron TP"
    ElseIf clsMain.PlattformType = SellatorBase.ePlattformType.WindowsDesktop Then
      m_MyDiscoveryData.Name = "JetMaster TP"
    Else
      m_MyDiscoveryData.Name = "Vario"
    End If
    m_MyDiscoveryData.SelectedFeatures = DiscoveryData.Features.AutoSN
    m_MyDiscoveryData.SerialNumber = clsMain.Base.SystemSettings.SerialNumber
    m_MyDiscoveryData.Version = clsMain.Base.VersionString

    m_Timer.Interval = 2000
    m_Timer.Enabled = True

  End Sub

  Public Sub StartServer()
    Restart()
  End Sub

  ''' <summary>
  ''' Rebuilds everything in order: route setup, stop the old thread, close the old sockets, then
  ''' open new ones and start a fresh thread. Each stage has its own Try, so a failure in one stage
  ''' does not skip the next.
  ''' </summary>
  Public Sub Restart()
    Try
      ' Adds a default route on eth0 and waits for the command to finish. Where the command cannot
      ' be started, the exception is swallowed and setup continues.
      Dim ipProcess As Process = Process.Start("/sbin/ip", "route add default dev eth0")
      ipProcess.WaitForExit()
    Catch ex As Exception
    End Try

    Try
      ' An idle old thread rechecks this flag at least every 100 ms, so the 1 s join normally lets
      ' it exit before its sockets are closed below.
      m_running = False
      If Not m_Thread Is Nothing Then
        m_Thread.Join(1000)
      End If
    Catch ex As Exception
    End Try

    Try
      If Not m_UDPSender Is Nothing Then
        m_UDPSender.Close()
      End If
      If Not m_UDPReciever Is Nothing Then
        m_UDPReciever.Close()
      End If
      If Not m_UDPLinuxReciever Is Nothing Then
        m_UDPLinuxReciever.Close()
      End If
    Catch ex As Exception
    End Try

    Try
      m_running = True

      m_UDPSender = New Net.Sockets.UdpClient
      m_UDPReciever = New Net.Sockets.UdpClient
      m_UDPReciever.Client.Bind(m_BroadcastEndpoint)

      m_UDPLinuxReciever = New Net.Sockets.UdpClient
      m_UDPLinuxReciever.Client.Bind(New Net.IPEndPoint(System.Net.IPAddress.Any, m_UPDPort))

      m_UDPSender.EnableBroadcast = True
      m_UDPReciever.EnableBroadcast = True

      m_Thread = New Thread(AddressOf HandleServer)
      m_Thread.Name = "UDPDiscovery Thread"
      m_Thread.Start()

    Catch ex As Exception
      CentralLog.Log(CentralLog.eSeverity.High, CentralLog.eCategory.Maintenance, "DiscoveryStartCrash " & ex.Message)
    End Try
  End Sub

  Public Sub HandleServer()
    Try

      While m_running
        ' Available is a byte count, and any nonzero value counts as True. Polling with a short
        ' sleep lets the loop see m_running go False, which a blocking Receive would not.
        If m_UDPReciever.Client.Available Then
          Dim remoteEndpoint As Net.IPEndPoint = New Net.IPEndPoint(System.Net.IPAddress.Any, m_UPDPort)
          ' Receive overwrites remoteEndpoint with the sender's address, which HandleData uses as
          ' the list key.
          Dim recievedBytes() As Byte = m_UDPReciever.Receive(remoteEndpoint)
          HandleData(recievedBytes, remoteEndpoint)
        ElseIf m_UDPLinuxReciever.Client.Available Then
          Dim remoteEndpoint As Net.IPEndPoint = New Net.IPEndPoint(System.Net.IPAddress.Any, m_UPDPort)
          Dim recievedBytes() As Byte = m_UDPLinuxReciever.Receive(remoteEndpoint)
          HandleData(recievedBytes, remoteEndpoint)
        Else
          Thread.Sleep(100)
        End If
      End While
    Catch ex As Exception
      CentralLog.Log(CentralLog.eSeverity.High, CentralLog.eCategory.Maintenance, "Discovery crashed: " & ex.Message)
    End Try
    ' Runs whether the loop ended normally or by exception. Restart may already have closed these
    ' sockets, so errors here are caught.
    Try
      m_UDPSender.Close()
      m_UDPReciever.Close()
      m_UDPLinuxReciever.Close()
    Catch ex As Exception
      System.Threading.Thread.Sleep(2000)
    End Try
  End Sub

  Private Sub Discover()
    If m_LastSend.AddSeconds(2) < DateTime.Now Then
      Try
        ' Broadcasts this device's own data to the configured port. Any send error, including one
        ' from a sender that was never created, is dropped.
        m_UDPSender.Send(m_MyDiscoveryData.ToSendBytes, m_MyDiscoveryData.ToSendBytes.Length, CType(m_BroadcastEndpoint, Net.IPEndPoint))
      Catch ex As Exception

      End Try
    End If
  End Sub

  Private Sub HandleData(ByRef recievedBytes As Byte(), ByVal RemoteEndpoint As Net.IPEndPoint)
    Try
      ' A packet that fails to parse throws, is logged below and is skipped, and the receive
      ' thread keeps running.
      Dim s As String = System.Text.ASCIIEncoding.ASCII.GetString(recievedBytes, 0, recievedBytes.Length)
      Dim remoteData As New DiscoveryData(s, RemoteEndpoint.Address.ToString)

      CentralLog.Log(CentralLog.eSeverity.Low, CentralLog.eCategory.Maintenance, remoteData.IpAddress & " " & remoteData.ToString)

      ' Clients drop packets whose sender matches the local IP from NetworkTools, which filters
      ' out their own broadcasts.
      If m_IsServer = False Then
      If Object.Equals(RemoteEndpoint.Address, System.Net.IPAddress.Parse(clsMain.Base.NetworkTools.IPNumber)) Then Return
      End If

      SyncLock m_Lock
        ' Removes at most one earlier entry from the same address, then appends the new one. The
        ' list therefore keeps the latest packet per IP at its end.
        For i As Integer = 0 To m_Discoverd.Count - 1
          If m_Discoverd(i).IpAddress = RemoteEndpoint.Address.ToString() Then
            m_Discoverd.Remove(m_Discoverd(i))
            Exit For
          End If
        Next
        m_Discoverd.Add(remoteData)
      End SyncLock

      ' When this device has SlaveSearching and the peer has MasterSearching, it rebroadcasts its
      ' own data at once instead of waiting for the timer.
      If (m_MyDiscoveryData.SelectedFeatures And DiscoveryData.Features.SlaveSearching) AndAlso (remoteData.SelectedFeatures And DiscoveryData.Features.MasterSearching) Then
        m_UDPSender.Send(m_MyDiscoveryData.ToSendBytes, m_MyDiscoveryData.ToSendBytes.Length, CType(m_BroadcastEndpoint, Net.IPEndPoint))
      End If
    Catch ex As Exception
      CentralLog.Log(CentralLog.eSeverity.Medium, CentralLog.eCategory.Maintenance, "Discovery packet failed: " & ex.Message)
    End Try

  End Sub

  ''' <summary>
  ''' Windows Forms timer, so Tick runs on the thread that owns the message loop, not on the
  ''' discovery thread.
  ''' </summary>
  Private WithEvents m_Timer As New Windows.Forms.Timer
  Private m_LastSend As New DateTime(0)

  ''' <summary>
  ''' Matches on the address only and ignores the port. It returns an empty string when nothing
  ''' matches, and the cast throws if the endpoint is not an IPEndPoint.
  ''' </summary>
  Public Function GetSNFromIP(ByVal Endpoint As Net.EndPoint) As String
    Dim ep As System.Net.IPEndPoint = CType(Endpoint, System.Net.IPEndPoint)
    SyncLock m_Lock
      For Each DiscoveryData As DiscoveryData In m_Discoverd
        If DiscoveryData.IpAddress = ep.Address.ToString() Then
          Return DiscoveryData.SerialNumber
        End If
      Next
    End SyncLock
    Return ""
  End Function

  ''' <summary>
  ''' Only clears the flag. HandleServer notices it after at most one more sleep or receive, then
  ''' closes the sockets itself.
  ''' </summary>
  Public Sub stopRunning()
    m_running = False
  End Sub

  Public Function GetToolServerIP() As String
    If Not clsMain.Base.SystemSettings.ToolServerIP = "" AndAlso Not clsMain.Base.SystemSettings.ToolServerIP = "0.0.0.0" Then
      Return clsMain.Base.SystemSettings.ToolServerIP
    End If

    SyncLock m_Lock
      For Each DiscoveryData As DiscoveryData In m_Discoverd
        If (DiscoveryData.SelectedFeatures And DiscoveryData.Features.ToolServer) > 0 Then
          Return DiscoveryData.IpAddress
        End If
      Next
    End SyncLock
    Return ""


  End Function

  Private Sub m_Timer_Tick(sender As Object, e As EventArgs) Handles m_Timer.Tick
    SyncLock m_Lock
      Try
        ' Iterates backward so a removal does not shift indices still to be visited. At a 1 s
        ' interval, an entry whose EntryTime is 60.5 s in the past is removed on the next tick.
        For i As Integer = m_Discoverd.Count - 1 To 0 Step -1
          If m_Discoverd(i).EntryTime.AddMinutes(1) < DateTime.Now Then
            m_Discoverd.Remove(m_Discoverd(i))
          End If
        Next
      Catch ex As Exception
      End Try
    End SyncLock

    Discover()
  End Sub

  ''' <summary>
  ''' Entries come back as devices broadcast or answer again.
  ''' </summary>
  Public Sub ClearList()
    SyncLock m_Lock
      m_Discoverd.Clear()
    End SyncLock
  End Sub
End Class
