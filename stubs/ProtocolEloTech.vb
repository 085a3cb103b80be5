' Stand-in (not the maker's code) for ProtocolEloTech, the EloTech machine protocol (RS232/RS485, or TCP through a Moxa serial server).
' The first commit holds none of its logic; this class carries what the catalog (Protocols)
' gives its constructor (name, type, interface, setting strings) and handles no frames:
' Init answers False. Common part: ProtocolStandIn.vb.
Public Class ProtocolEloTech
    Inherits ProtocolStandIn

    Public Sub New(Typ As Protocols.eProtocolTyp, InterfaceTyp As Protocols.eInterfaceTyp, SettingStrings As String, DefaultSetting As String)
        MyBase.New("ELOTECH", Typ, InterfaceTyp, SettingStrings, DefaultSetting)
    End Sub
End Class
