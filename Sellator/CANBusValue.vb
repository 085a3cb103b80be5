Imports System.Text

''' <summary>
''' One object of a heating module's CAN bus dictionary, held by a controller (zone number 0) or
''' by a zone. Public values are typed by eValueType, driver values by a key string. The SDO
''' index, command bytes and factor come from Device.DefineCANBusIdentifier. The value is kept in
''' user units; on the wire it is value × factor.
''' </summary>
Public Class CANBusValue

    ''' <summary>
    ''' Contiguous from 0: DeviceZone creates one value per member.
    ''' </summary>
    Public Enum eValueType
        HeatingOutput = 0
        CurrentSignal = 1
        VoltageSignal1 = 2
        LineCurrent = 3
        LeakageCurrent = 4
        HeatingTempSetpoint = 5
        ZeroCurrentReference = 6
        MaxCurrentReference = 7
        SensorType = 8
        Frequency = 9
        LeakageCurrentBorder = 10
        ControlMode = 11
        StoreParameters = 12
        HeatingMode = 13
        Phase1Zones = 14
        Phase2Zones = 15
        Phase3Zones = 16
        StartCurrentMeasure = 17
        FirmwareVersion = 18
        HardwareVersion = 19
        BootLoaderVersion = 20
        DiagnosticStateMachine = 21
        Dips = 22
        DiagnosticStart = 23
        SinglePhaseOnly = 24
    End Enum

    ''' <summary>
    ''' Read: Void → Read_DataAvailible (SendReadRequest) → WriteRequest_Send (the driver sent
    ''' GetReadCmd) → Read_HasValue (ConfirmRead). Write: Write_DataAvailible (SendWriteRequest) →
    ''' WriteRequest_Send (the driver sent GetWriteCmd) → Read_HasValue (ConfirmWrite).
    ''' Value(True) takes Read_HasValue back to Void.
    ''' </summary>
    Public Enum eValueRequestState
        Void = 0
        Read_DataAvailible = 1
        Write_DataAvailible = 2
        WriteRequest_Send = 3
        Read_HasValue = 4
    End Enum

    Private m_ValueTyp As eValueType
    Private m_DriverKey As String
    Private m_ZoneNo As Integer

    Private m_Value As Double
    Private m_VersionsString As String = ""
    Private m_ValueRequestState As eValueRequestState = eValueRequestState.Void

    ''' <summary>
    ''' When the last request went out without an answer yet; Nothing when none is pending.
    ''' </summary>
    Private m_TransmitTime As Date = Nothing

    Public Sub New(ValueTyp As Integer, ZoneNo As Integer)
        m_ValueTyp = ValueTyp
        m_ZoneNo = ZoneNo
    End Sub

    Public Sub New(DriverKey As String, ZoneNo As Integer)
        m_DriverKey = DriverKey
        m_ValueTyp = -1
        m_ZoneNo = ZoneNo
    End Sub

    ''' <summary>
    ''' -1 for a driver value.
    ''' </summary>
    Public ReadOnly Property ValueTyp As eValueType
        Get
            Return m_ValueTyp
        End Get
    End Property

    ''' <summary>
    ''' Nothing for a public value.
    ''' </summary>
    Public ReadOnly Property DriverKey As String
        Get
            Return m_DriverKey
        End Get
    End Property

    Private ReadOnly Property Identifier As Device.CANBusIdentifier
        Get
            Dim id As Device.CANBusIdentifier = Nothing
            If m_DriverKey IsNot Nothing Then
                Device.DriverIdentifiers.TryGetValue(m_DriverKey, id)
            Else
                Device.TypeIdentifiers.TryGetValue(m_ValueTyp, id)
            End If
            If id Is Nothing Then
                Throw New InvalidOperationException("No CAN bus identifier defined for " & If(m_DriverKey, m_ValueTyp.ToString))
            End If
            Return id
        End Get
    End Property

    ''' <summary>
    ''' The SDO index, compared by the driver with the index of a reply.
    ''' </summary>
    Public ReadOnly Property CobID As Integer
        Get
            Return Identifier.Index
        End Get
    End Property

    ''' <summary>
    ''' Controller values use sub-index 0; a zone's values its 1-based position in its controller.
    ''' </summary>
    Private ReadOnly Property SubIndex As Integer
        Get
            If m_ZoneNo = 0 Then Return 0
            Return ((m_ZoneNo - 1) Mod Device.ZonesPerController) + 1
        End Get
    End Property

    Public Property ValueRequestState As eValueRequestState
        Get
            Return m_ValueRequestState
        End Get
        Set(value As eValueRequestState)
            m_ValueRequestState = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing in the program sets it: always False.
    ''' </summary>
    Public ReadOnly Property IgnoreWriteTOCANBus As Boolean

    ''' <summary>
    ''' Whole seconds since the pending request was sent; 0 when nothing is pending.
    ''' </summary>
    Public ReadOnly Property LastCANBusTranmitBefore As Integer
        Get
            If m_TransmitTime = Nothing Then Return 0
            Return CInt(Math.Floor((Date.Now - m_TransmitTime).TotalSeconds))
        End Get
    End Property

    ''' <summary>
    ''' The last value written or read, in user units. ResetFlag takes Read_HasValue back to Void,
    ''' so the next Read_HasValue means a new answer.
    ''' </summary>
    Public Function Value(ResetFlag As Boolean) As Double
        If ResetFlag AndAlso m_ValueRequestState = eValueRequestState.Read_HasValue Then
            m_ValueRequestState = eValueRequestState.Void
        End If
        Return m_Value
    End Function

    ''' <summary>
    ''' The version text of the last version reply (empty before one came). The flag is not used.
    ''' </summary>
    Public ReadOnly Property VersionsString(flag As Boolean) As String
        Get
            Return m_VersionsString
        End Get
    End Property

    Public Sub SendReadRequest()
        m_ValueRequestState = eValueRequestState.Read_DataAvailible
    End Sub

    Public Sub SendWriteRequest(v As Double)
        m_Value = v
        m_ValueRequestState = eValueRequestState.Write_DataAvailible
    End Sub

    ''' <summary>
    ''' [read cmd, index lo, index hi, sub, 0, 0, 0, 0].
    ''' </summary>
    Public Function GetReadCmd() As Byte()
        Dim id = Identifier
        m_TransmitTime = Date.Now
        Return New Byte() {CByte(id.ReadCmd), CByte(id.Index And &HFF), CByte((id.Index >> 8) And &HFF), CByte(SubIndex), 0, 0, 0, 0}
    End Function

    ''' <summary>
    ''' [write cmd, index lo, index hi, sub, value × factor little-endian, 0-padded]. The number of
    ''' value bytes follows the command byte (2F: 1, 2B: 2, 27: 3, 23 and 22: 4).
    ''' </summary>
    Public Function GetWriteCmd() As Byte()
        Dim id = Identifier
        Dim frame() As Byte = {CByte(id.WriteCmd), CByte(id.Index And &HFF), CByte((id.Index >> 8) And &HFF), CByte(SubIndex), 0, 0, 0, 0}
        Dim raw() As Byte = BitConverter.GetBytes(CInt(m_Value * id.Factor))
        Array.Copy(raw, 0, frame, 4, DataLength(id.WriteCmd))
        m_TransmitTime = Date.Now
        Return frame
    End Function

    ''' <summary>
    ''' A version reply (byte 0 = 0) carries up to 7 ASCII characters; an SDO read reply (4F, 4B,
    ''' 47, 43) the raw value little-endian from byte 4, stored divided by the factor.
    ''' </summary>
    Public Sub ConfirmRead(data As Byte())
        If data(0) = 0 Then
            m_VersionsString = Encoding.ASCII.GetString(data, 1, 7).Trim(ControlChars.NullChar)
        Else
            Dim raw As Long = 0
            For i As Integer = 0 To DataLength(data(0)) - 1
                raw += CLng(data(4 + i)) << (8 * i)
            Next
            m_Value = raw / Identifier.Factor
        End If
        m_TransmitTime = Nothing
        m_ValueRequestState = eValueRequestState.Read_HasValue
    End Sub

    Public Sub ConfirmWrite()
        ' A value written again before this answer came stays to be sent.
        If m_ValueRequestState = eValueRequestState.Write_DataAvailible Then Return
        m_TransmitTime = Nothing
        m_ValueRequestState = eValueRequestState.Read_HasValue
    End Sub

    ''' <summary>
    ''' Bits 2-3 of an SDO command byte count the unused bytes of the 4 data bytes.
    ''' </summary>
    Private Shared Function DataLength(Cmd As Integer) As Integer
        Return 4 - ((Cmd >> 2) And 3)
    End Function

End Class

''' <summary>
''' The values of one controller or zone. Driver keys are compared without case.
''' </summary>
Public Class CANBusValues
    Inherits List(Of CANBusValue)

    Public Function GetPublicValue(ValueTyp As CANBusValue.eValueType) As CANBusValue
        Return Find(Function(v) v.DriverKey Is Nothing AndAlso v.ValueTyp = ValueTyp)
    End Function

    Public Function GetDriverValue(Key As String) As CANBusValue
        Return Find(Function(v) v.DriverKey IsNot Nothing AndAlso String.Equals(v.DriverKey, Key, StringComparison.OrdinalIgnoreCase))
    End Function

End Class
