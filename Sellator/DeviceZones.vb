''' <summary>
''' Keeps zones both as a list in insertion order and in an array indexed by zone number minus one,
''' so GetZoneByNo looks up by number. It returns Nothing for numbers outside the array and for
''' slots never filled.
''' </summary>
Public Class DeviceZones
    Inherits List(Of DeviceZone)

    Private m_Zones() As DeviceZone

    Friend Overloads Sub Add(Item As DeviceZone)
        MyBase.Add(Item)
        If m_Zones Is Nothing Then
            ReDim m_Zones(Item.No - 1)
        ElseIf m_Zones.Length < Item.No Then
            ReDim Preserve m_Zones(Item.No - 1)
        End If
        ' A repeated number overwrites its slot, while the list keeps both zones.
        m_Zones(Item.No - 1) = Item
    End Sub

    Public Function GetZoneByNo(No As Integer) As DeviceZone
        If m_Zones Is Nothing OrElse No < 1 OrElse No > m_Zones.Length Then
            Return Nothing
        Else
            Return m_Zones(No - 1)
        End If

    End Function

End Class
