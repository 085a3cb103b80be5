''' <summary>
''' A request of a machine, raised by a protocol as RequestFromDevice: one ZoneRequest per register
''' it reads or writes. The handler answers each one (Value for a read, the write applied) and sets
''' its RequestResult; anything not rrOK makes the protocol answer with its exception frame.
''' </summary>
Public Class DeviceRequest
    Private m_ZoneRequests As New List(Of ZoneRequest)

    ''' <summary>
    ''' The protocol passes itself; no handler here needs it.
    ''' </summary>
    Public Sub New(Source As IProtocol)
    End Sub

    Public ReadOnly Property ZoneRequests As List(Of ZoneRequest)
        Get
            Return m_ZoneRequests
        End Get
    End Property

    Public Sub AddZoneRequest(DeviceNo As Integer, Parameter As Integer, Typ As ZoneRequest.eRequestTyp, Value As Double)
        m_ZoneRequests.Add(New ZoneRequest(DeviceNo, Parameter, Typ, Value))
    End Sub
End Class

Public Class ZoneRequest
    ''' <summary>
    ''' Values are the register numbers ProtocolFanucOldNurRS485 accepts (reads 1-6, 26, 27, 94, 200).
    ''' Writes are accepted only for ptElotechSoftwareVersion, ptElotechSensor, ptFanucLimitValueHigh,
    ''' ptFanucTempUnit and ptFanucAdaption. The protocol sends ptElotechClampsTemp,
    ''' ptElotechSoftwareVersion and ptElotechSensor as whole numbers, all others ×10.
    ''' </summary>
    Enum eParameterTyp
        ptFanucActualValue = 1          'actual temperature of the zone
        ptFanucSetPoint = 2             'set point of the zone
        ptFanucLimitValueHigh = 3       'upper tolerance band of the zone
        ptFanucLimitValueLow = 4        'lower tolerance band of the zone
        ptFanucOutputPower = 5          'output of the zone in %
        ptFanucAdaption = 6             '1 = adaption requested or running
        ptElotechSensor = 26            'sensor type (SellatorBase.eSensorType as a number)
        ptElotechClampsTemp = 27        'terminal temperature
        ptFanucTempUnit = 94            'temperature unit (SellatorBase.eTempUnit as a number)
        ptElotechSoftwareVersion = 200  'software version as a number
    End Enum

    Enum eRequestTyp
        rtSendParameter
        rtWriteParameterPermanent
    End Enum

    Enum eRequestResult
        rrNotProcessed
        rrOK
        rrNotSupported
    End Enum

    Public DeviceNo As Integer
    Public Parameter As Integer
    Public RequestTyp As eRequestTyp
    Public Value As Double
    Public RequestResult As eRequestResult = eRequestResult.rrNotProcessed

    Public Sub New(DeviceNo As Integer, Parameter As Integer, RequestTyp As eRequestTyp, Value As Double)
        Me.DeviceNo = DeviceNo
        Me.Parameter = Parameter
        Me.RequestTyp = RequestTyp
        Me.Value = Value
    End Sub

    Public ReadOnly Property ParameterTyp As eParameterTyp
        Get
            Return CType(Parameter, eParameterTyp)
        End Get
    End Property
End Class
