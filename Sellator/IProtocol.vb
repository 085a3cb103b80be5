Imports SellatorOPCServer

Public Interface IProtocol
    ''' <summary>
    ''' Angaben der generischen Verbindungsparameter als Strings in einem Array
    ''' </summary>
    ReadOnly Property PossibleSettingStrings() As String()
    ''' <summary>
    ''' Angabe des Default-Parameterstrings
    ''' </summary>
    ReadOnly Property DefaultSettingString As String

    ''' <summary>
    ''' Presets/Voreinstellungen und Defaultparameter im RS-Strings sind Vorschläge für Einstellungen und MÜSSEN vor dem 
    ''' Einsatz der Schnittstelle angepasst werden. (Settingstrings)
    ''' </summary>
#If (OPCFrame) Then
    ''' <summary>
    ''' Which Init signature exists depends on the OPCFrame compile symbol, so implementations must
    ''' be built with the same symbols to match this interface.
    ''' </summary>
    Function Init(DeviceID As Integer, DeviceZoneCount As Integer, Port As String, SettingString As String) As Boolean
#Else
    ''' <summary>
    ''' Only in this variant does the caller pass the first zone number.
    ''' </summary>
    Function Init(DeviceID As Integer, DeviceZoneCount As Integer, Port As String, SettingString As String, FirstZoneNo As Integer) As Boolean
#End If
    Sub Close()


    ''' <summary>
    ''' HexDarstellung
    ''' </summary>
    Event DataReceived(ByVal DataHexStr As String) 'HexDarstellung
    Event DataSend(ByVal DataHexStr As String)

    Event DebugInfo(ByVal Status As String)
    Event LogEntry(ByVal LogText As String)
    Event LogDebugEntry(ByVal DebugLogText As String)
    Event LogMoxaConnection(ByVal connected As Boolean)
    Event DataError As DataErrorEventHandler
    Event RequestFromDevice As RequestFromDeviceEventHandler


    ReadOnly Property Name As String
    ''' <summary>
    ''' Bausteintyp  S5/S7
    ''' </summary>
    ReadOnly Property ProtocolTyp As Protocols.eProtocolTyp

    ReadOnly Property InterfaceTyp As Protocols.eInterfaceTyp

    ''' <summary>
    ''' Steuerungstyp oder Lagerverwaltung
    ''' </summary>
    Property ApplicationTyp As eApplicationType

    Enum eApplicationType
        Device = 0
        GUI = 1
    End Enum
    Delegate Sub DataErrorEventHandler(ByVal DataHexStr As String)
    ''' <summary>
    ''' Req is passed ByRef, so a handler may replace the request object the caller then sees.
    ''' </summary>
    Delegate Sub RequestFromDeviceEventHandler(ByRef Req As DeviceRequest)

End Interface
