' Configures and reads the eth0 network settings of a Linux host by running ifconfig, dhcpcd, ip
' and route, and keeps marker and value files under /RW/Config. The DHCP marker file is the shared
' state: SetLocalIPAddress creates or deletes it, and ReadIsDHCP, GetLocalIPAddress and
' ReadDefaultGateway read it. The gateway file written by SetNewDefaultGateway is what
' ReadDefaultGateway returns when DHCP is off. It is also the fallback when DHCP gives no default
' route. A small list class for NVSChannel items is declared here as well.
Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets


Public Class NetTools

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Starts as True, so broadcast messages are enabled until a caller turns them off through the
    ''' property below.
    ''' </summary>
    Private m_BroadCastMessagesEnabled As Boolean = True

    Public Property BroadCastMessagesEnabled As Boolean
        Get
            Return m_BroadCastMessagesEnabled
        End Get
        Set(value As Boolean)
            m_BroadCastMessagesEnabled = value
        End Set
    End Property

    Dim m_Sock As Socket
    Dim m_IPEnd As New IPEndPoint(IPAddress.Broadcast, 9050)
    Dim m_AdapterName As String
    Dim m_IPAdresse As String
    Dim m_SubNetMask As String
    Dim m_IsDHCP As Boolean
    Dim m_DefaultGateway As String = "0.0.0.0"

    Public ReadOnly Property IPNumber() As String
        Get
            ' Resolves the local host name through DNS and takes the first IPv4 entry in the list
            ' order that DNS returns. IPv6 entries are skipped, and "(None)" is returned when the
            ' list has no IPv4 address.
            Dim host As IPHostEntry = Dns.GetHostEntry(Dns.GetHostName())
            Dim strIPAddress = "(None)"

            For Each ip As IPAddress In host.AddressList
                If ip.AddressFamily = AddressFamily.InterNetwork Then
                    strIPAddress = ip.ToString()
                    Exit For
                End If
            Next

            Return strIPAddress
        End Get
    End Property

    ''' <summary>
    ''' Returns the names of interfaces whose type is Ethernet and whose upper-cased name does not
    ''' contain "LOOP". Operational status is not checked, so an Ethernet adapter that is down is
    ''' still listed. An empty array results when nothing matches.
    ''' </summary>
    Public Function GetAllActiveNetworkInterfaces() As String()
        Dim liste As List(Of String) = New List(Of String)

        For Each netinterface As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
            If netinterface.Name.ToUpper.Contains("LOOP") Or netinterface.NetworkInterfaceType <> NetworkInterfaceType.Ethernet Then
                'Ignorieren
            Else
                liste.Add(netinterface.Name)
            End If
        Next

        Return liste.ToArray
    End Function


    ''' <summary>
    ''' Always acts on eth0. In DHCP mode the IP and Subnet arguments are ignored. Each external
    ''' command is awaited before the next starts, so the address is cleared before dhcpcd is
    ''' stopped and restarted.
    ''' </summary>
    Public Sub SetLocalIPAddress(IP As String, Subnet As String, isDHCP As Boolean)
        If isDHCP = True Then
            Dim Proz As System.Diagnostics.Process
            'Statische IP löschen
            Proz = Process.Start("/sbin/ifconfig", "eth0 0.0.0.0")
            Proz.WaitForExit()
            Proz = Process.Start("/sbin/dhcpcd", "-k eth0") 'OFF
            Proz.WaitForExit()
            'ON
            Proz = Process.Start("/sbin/dhcpcd", "-n eth0")
            Proz.WaitForExit()
            ' The empty marker file is the only record of DHCP mode; ReadIsDHCP and
            ' GetLocalIPAddress test for its existence.
            File.Create("/RW/Config/DHCP").Close()
        Else
            Dim Proz As System.Diagnostics.Process
            Dim ParsedIP As IPAddress = Nothing
            Dim ParsedSubnet As IPAddress = Nothing
            ' Both strings must parse as IP addresses, otherwise the method returns without
            ' touching the interface or the config files.
            If Not IPAddress.TryParse(IP, ParsedIP) OrElse Not IPAddress.TryParse(Subnet, ParsedSubnet) Then Return
            Proz = Process.Start("/sbin/ifconfig", "eth0 " + ParsedIP.ToString() + " netmask " + ParsedSubnet.ToString())
            Proz.WaitForExit()
            ' Deleting the DHCP marker switches the stored mode to static. Only the IP text is
            ' persisted; the subnet mask is not written.
            If File.Exists("/RW/Config/DHCP") Then File.Delete("/RW/Config/DHCP")
            If File.Exists("/RW/Config/IP") Then File.Delete("/RW/Config/IP")
            File.WriteAllText("/RW/Config/IP", IP)
        End If
    End Sub

    ''' <summary>
    ''' isDHCP comes from the marker file, not from the interface itself. If the interface has
    ''' several IPv4 addresses the last one wins. If it has none, IP and SubNetMask keep the values
    ''' the caller passed in.
    ''' </summary>
    Public Sub GetLocalIPAddress(ByRef IP As String, ByRef SubNetMask As String, ByRef isDHCP As Boolean, NetInterface As NetworkInterface)
        isDHCP = File.Exists("/RW/Config/DHCP")

        For Each unicastIPAddressInformation As UnicastIPAddressInformation In NetInterface.GetIPProperties().UnicastAddresses
            If unicastIPAddressInformation.Address.AddressFamily = AddressFamily.InterNetwork Then
                IP = unicastIPAddressInformation.Address.ToString
                SubNetMask = unicastIPAddressInformation.IPv4Mask.ToString
            End If
        Next
    End Sub

    Public Function ReadDefaultGateway() As String
        Dim result As String = "0.0.0.0"

        Dim isDHCP As Boolean = ReadIsDHCP()

        'Wenn es eine gespeicherte Standardroute gibt
        Try
            If File.Exists("/RW/Config/Gateway") Then
                Dim GateWayString As String = File.ReadAllText("/RW/Config/Gateway")
                Dim tmp As IPAddress = IPAddress.Parse(GateWayString)
                result = GateWayString
            End If


            If isDHCP = True Then
                Dim Proz As Process = New Process() With {
                .StartInfo = New ProcessStartInfo()
            }


                With Proz.StartInfo
                    .FileName = "/sbin/ip"
                    .Arguments = "route"
                    .UseShellExecute = False
                    .RedirectStandardOutput = True
                    .CreateNoWindow = False
                End With

                Proz.Start()

                ' Output is read to the end before use, which also waits for the command to finish
                ' writing.
                Dim StandardOutput As String = Proz.StandardOutput.ReadToEnd()

                Try
                    ' Takes the text after the first "default via " up to " dev eth0". For a line
                    ' "default via G dev eth0 proto dhcp" this gives "G". With no default route,
                    ' index 1 does not exist and the inner catch keeps the saved value.
                    Dim GatewayTemp As String = StandardOutput.Split(New String() {"default via "}, StringSplitOptions.None)(1).Split(New String() {" dev eth0"}, StringSplitOptions.RemoveEmptyEntries)(0)

                    If GatewayTemp <> "" Then result = GatewayTemp

                Catch ex As Exception
                    'Wenn DHCP und keine Standardroute, dann 0.0.0.0 zurückgeben
                End Try
            End If
        Catch ex As Exception
            Return "0.0.0.0"
        End Try

        Return result
    End Function

    Public Function ReadIsDHCP() As Boolean
        Return File.Exists("/RW/Config/DHCP")
    End Function

    ''' <summary>
    ''' Nothing happens for text that does not parse as an IP address. The file is written before
    ''' the route commands, so the value is stored even if they fail. Every default route is flushed
    ''' first so that only the new one via eth0 remains. All errors are swallowed.
    ''' </summary>
    Public Sub SetNewDefaultGateway(newDefaultGateway As String)
        Try
            Dim ParsedGateway As IPAddress = Nothing
            If Not IPAddress.TryParse(newDefaultGateway, ParsedGateway) Then Return

            'Gateway in Config speichern
            File.WriteAllText("/RW/Config/Gateway", newDefaultGateway)

            'Standardroute löschen
            Dim DeleteStandardRouteProcess As Process = Process.Start("/sbin/ip", "route flush 0/0")
            DeleteStandardRouteProcess.WaitForExit()

            'Neue Standardroute hinzufügen
            Dim InsertStandardRouteProcess As Process = Process.Start("/sbin/route", "add default gw " + ParsedGateway.ToString() + " eth0")
            InsertStandardRouteProcess.WaitForExit()
        Catch ex As Exception

        End Try


    End Sub
End Class


''' <summary>
''' Only code in the same assembly can create instances, because the constructor is Friend.
''' </summary>
Public Class NVSChannels
    Inherits List(Of NVSChannel)

    Friend Sub New()

    End Sub
End Class
