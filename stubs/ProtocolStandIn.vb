' Stand-in (not the maker's code): common part of the protocol stand-ins ProtocolEloTech,
' ProtocolARBURG, ProtocolModbus and ProtocolEngelTCP. It keeps what the catalog (Protocols)
' hands to the constructor and handles no frames: Init answers False, so the program never
' counts such a protocol as started.
Public MustInherit Class ProtocolStandIn
    Implements IProtocol

    Private m_Name As String
    Private m_ProtocolTyp As Protocols.eProtocolTyp
    Private m_InterfaceTyp As Protocols.eInterfaceTyp
    Private m_SettingStrings As String
    Private m_DefaultSetting As String
    Private m_ApplicationTyp As IProtocol.eApplicationType

    Protected Sub New(Name As String, Typ As Protocols.eProtocolTyp, InterfaceTyp As Protocols.eInterfaceTyp, SettingStrings As String, DefaultSetting As String)
        m_Name = Name
        m_ProtocolTyp = Typ
        m_InterfaceTyp = InterfaceTyp
        m_SettingStrings = SettingStrings
        m_DefaultSetting = DefaultSetting
    End Sub

    Public ReadOnly Property Name As String Implements IProtocol.Name
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property ProtocolTyp As Protocols.eProtocolTyp Implements IProtocol.ProtocolTyp
        Get
            Return m_ProtocolTyp
        End Get
    End Property

    Public ReadOnly Property InterfaceTyp As Protocols.eInterfaceTyp Implements IProtocol.InterfaceTyp
        Get
            Return m_InterfaceTyp
        End Get
    End Property

    Public ReadOnly Property PossibleSettingStrings As String() Implements IProtocol.PossibleSettingStrings
        Get
            Return m_SettingStrings.Split(";"c)
        End Get
    End Property

    Public ReadOnly Property DefaultSettingString As String Implements IProtocol.DefaultSettingString
        Get
            Return m_DefaultSetting
        End Get
    End Property

    Public Property ApplicationTyp As IProtocol.eApplicationType Implements IProtocol.ApplicationTyp
        Get
            Return m_ApplicationTyp
        End Get
        Set(value As IProtocol.eApplicationType)
            m_ApplicationTyp = value
        End Set
    End Property

    ''' <summary>
    ''' Handles no frames: the machine's protocol is not part of this program.
    ''' </summary>
    Public Function Init(DeviceID As Integer, DeviceZoneCount As Integer, Port As String, SettingString As String, FirstZoneNo As Integer) As Boolean Implements IProtocol.Init
        RaiseEvent LogEntry(m_Name & ": no protocol handling in this build")
        Return False
    End Function

    Public Sub Close() Implements IProtocol.Close
    End Sub

    Public Event DataReceived As IProtocol.DataReceivedEventHandler Implements IProtocol.DataReceived
    Public Event DataSend As IProtocol.DataSendEventHandler Implements IProtocol.DataSend
    Public Event DebugInfo As IProtocol.DebugInfoEventHandler Implements IProtocol.DebugInfo
    Public Event LogEntry As IProtocol.LogEntryEventHandler Implements IProtocol.LogEntry
    Public Event LogDebugEntry As IProtocol.LogDebugEntryEventHandler Implements IProtocol.LogDebugEntry
    Public Event LogMoxaConnection As IProtocol.LogMoxaConnectionEventHandler Implements IProtocol.LogMoxaConnection
    Public Event DataError As IProtocol.DataErrorEventHandler Implements IProtocol.DataError
    Public Event RequestFromDevice As IProtocol.RequestFromDeviceEventHandler Implements IProtocol.RequestFromDevice
End Class
