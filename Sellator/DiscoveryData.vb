''' <summary>
''' Holds one device's discovery record and converts it to and from a semicolon-separated ASCII
''' telegram. ToSendBytes builds the outgoing telegram from the fields. Before sending, it refreshes
''' the version from clsMain.Base and appends the active tool's name. The string constructor parses
''' an incoming telegram in the same field order and stamps it with the sender's IP address and the
''' current time. Both sides therefore depend on the order identifier, name, version, zone count,
''' selected features, serial number, tool name. ToString gives a readable line that leaves out
''' serial number and tool name.
''' </summary>
Public Class DiscoveryData
    ''' <summary>
    ''' Eindeutiger Identifier dieses Gerätes. Wird vom clsDiscovery-Object derzeit generiert.
    ''' </summary>
    Private m_Identifier As String


    ''' <summary>
    ''' Name des Objects, z.B. Fitron 1
    ''' </summary>
    Private m_Name As String = "Fitron 1"


    ''' <summary>
    ''' Versions-Info im Format 1.2.23.4 
    ''' </summary>
    Private m_Version As String = "1.2.3.4"


    ''' <summary>
    ''' Anzahl der Zonen. Kann später als Unterscheidungs-Kriterium verwendet werden
    ''' </summary>
    Private m_ZoneCount As Integer = 0


    ''' <summary>
    ''' ausgewählte Feautures
    ''' </summary>
    Private m_SelectedFeatures As UInt64 = 7


    ''' <summary>
    ''' Die IP-Adresse, von der das Discovery-Telegram empfangen wurde
    ''' </summary>
    Private m_IPAddress As String

    ''' <summary>
    ''' Der Zeitpunkt, bei dem die Daten in die Tabelle aufgenommen werden.
    ''' </summary>
    Private m_EntryTime As Date

    ''' <summary>
    ''' Sent as the sixth telegram field and filled from the sixth field when parsing.
    ''' </summary>
    Private m_SerialNumber As String = ""

    Private m_ToolName As String = ""

    Public Function ToSendBytes() As Byte()

        Dim strTool = ""
        If Not clsMain.Base.Tools Is Nothing Then
            ' Any exception while reading the tool or version is swallowed. The telegram is then
            ' still built with whatever tool name and version were set before the failure.
            Try
                If Not clsMain.Base.Tools.ActiveTool Is Nothing Then
                    strTool = clsMain.Base.Tools.ActiveTool.Name
                End If
                ' This overwrites the stored version permanently, not just for this telegram.
                Me.Version = clsMain.Base.VersionString
            Catch ex As Exception

            End Try

        End If
        ' ASCII encoding replaces any non-ASCII character, such as an umlaut in a name, with '?'.
        Return System.Text.Encoding.ASCII.GetBytes(m_Identifier & ";" & m_Name & ";" & m_Version & ";" & _
                                                   m_ZoneCount & ";" & m_SelectedFeatures & ";" & _
                                                   SerialNumber & ";" & strTool)
    End Function

    ''' <summary>
    ''' The IP address and time are set before parsing, so they survive a failed parse. Fields
    ''' beyond the seventh are ignored. With "X;Dev;1.0;3;5", the fields through features 5 are
    ''' taken. Reading parameter(5) then throws, the zone count is reset to 0, and serial number and
    ''' tool name keep their empty defaults.
    ''' </summary>
    Public Sub New(inputString As String, IPAddress As String)
        Try
            m_IPAddress = IPAddress
            m_EntryTime = Date.Now
            Dim parameter = inputString.Split(";"c)

            m_Identifier = parameter(0)
            m_Name = parameter(1)
            m_Version = parameter(2)
            m_ZoneCount = Convert.ToInt32(parameter(3))
            ' CULng accepts a decimal string such as "7". A negative or non-numeric value throws
            ' and lands in the catch.
            m_SelectedFeatures = CULng(parameter(4))
            m_SerialNumber = parameter(5)
            m_ToolName = parameter(6)
        Catch ex As Exception
            ' Only the zone count is reset. Other fields keep whatever was parsed before the
            ' error.
            m_ZoneCount = 0
        End Try
    End Sub

    ''' <summary>
    ''' Leaves all fields at their defaults. Identifier and IP address stay Nothing until set.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("Identifier: {0}, Name: {1}, Version: {2}, ZoneCount: {3}, SelectedFeatures: {4}, IpAddress: {5}, EntryTime: {6}",
         m_Identifier, m_Name, m_Version, m_ZoneCount, m_SelectedFeatures, m_IPAddress, m_EntryTime)
    End Function

#Region "Properties"
    Property Identifier() As String
        Get
            Return m_Identifier
        End Get
        Set(ByVal value As String)
            m_Identifier = value
        End Set
    End Property

    Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal value As String)
            m_Name = value
        End Set
    End Property

    Property Version() As String
        Get
            Return m_Version
        End Get
        Set(ByVal value As String)
            m_Version = value
        End Set
    End Property

    Property ZoneCount() As Integer
        Get
            Return m_ZoneCount
        End Get
        Set(ByVal value As Integer)
            m_ZoneCount = value
        End Set
    End Property

    Property SelectedFeatures() As UInt64
        Get
            Return m_SelectedFeatures
        End Get
        Set(ByVal value As UInt64)
            m_SelectedFeatures = value
        End Set
    End Property

    Property IpAddress() As String
        Get
            Return m_IPAddress
        End Get
        Set(ByVal value As String)
            m_IPAddress = value
        End Set
    End Property

    Property EntryTime() As Date
        Get
            Return m_EntryTime
        End Get
        Set(ByVal value As Date)
            m_EntryTime = value
        End Set
    End Property

    Property SerialNumber() As String
        Get
            Return m_SerialNumber
        End Get
        Set(ByVal value As String)
            m_SerialNumber = value
        End Set
    End Property


    Property ToolName() As String
        Get
            Return m_ToolName
        End Get
        Set(ByVal value As String)
            m_ToolName = value
        End Set
    End Property

    ''' <summary>
    ''' Bit values for SelectedFeatures. Each member is a distinct power of two, so they combine
    ''' with Or. The default 7 equals SellatorGerät, Master and Slave (1 + 2 + 4).
    ''' </summary>
    <Flags()>
    Enum Features
        SellatorGerät = 1
        Master = 2
        Slave = 4
        ToolServer = 8
        MasterSearching = 16
        SlaveSearching = 32
        OPCUA_Capable = 64
        OPCUA_Active = 128
        VarioMasterSearching = 256
        VarioSlaveSearching = 512
        Monitor = 1024
        AutoSN = 2048
    End Enum

#End Region
End Class
