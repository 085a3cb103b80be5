Partial Public Class clsMain

    Public Shared DeviceZoneCount As Integer

#Region "Master / Slave"
    Public Shared ControllerType As Device.eControllerType
    Public Shared SlaveZoneCount As Integer
    Public Shared SlavePhases As Byte()
    ''' <summary>
    ''' Set when the pairing link to the slave reports Disconnected; nothing clears it.
    ''' </summary>
    Public Shared ParingDisconnect As Boolean

#End Region

    Public Const isDebugMode As Boolean = False
    Public Shared SlaveIP As String

    ''' <summary>
    ''' Counts the public static fields of the enum type, which are its members, so the result
    ''' equals the number of eValueType values.
    ''' </summary>
    Public Shared Function GetItemCountForValueTypeEnum() As Integer
        Dim instance As New CANBusValue.eValueType
        Return instance.GetType.GetFields(System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public).Length
    End Function


End Class
