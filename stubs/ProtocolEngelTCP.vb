' Stand-in (not the maker's code) for ProtocolEngelTCP, the ENGEL machine protocol over TCP through a Moxa serial server.
' The first commit holds none of its logic; this class carries what the catalog (Protocols)
' gives its constructor (name, type, interface, setting strings) and handles no frames:
' Init answers False. Common part: ProtocolStandIn.vb.
Public Class ProtocolEngelTCP
    Inherits ProtocolStandIn

    Public Sub New(Typ As Protocols.eProtocolTyp, InterfaceTyp As Protocols.eInterfaceTyp, SettingStrings As String, DefaultSetting As String)
        MyBase.New("ENGEL", Typ, InterfaceTyp, SettingStrings, DefaultSetting)
    End Sub
End Class
