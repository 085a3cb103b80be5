' Stand-in (not the maker's code) for ProtocolModbus, the Sellator Modbus TCP interface (its FTP settings are in System/ModBusFTP.def).
' The first commit holds none of its logic; this class carries what the catalog (Protocols)
' gives its constructor (name, type, interface, setting strings) and handles no frames:
' Init answers False. Common part: ProtocolStandIn.vb.
Public Class ProtocolModbus
    Inherits ProtocolStandIn

    Public Sub New(Typ As Protocols.eProtocolTyp, InterfaceTyp As Protocols.eInterfaceTyp, SettingStrings As String, DefaultSetting As String)
        MyBase.New("Modbus TCP", Typ, InterfaceTyp, SettingStrings, DefaultSetting)
    End Sub
End Class
